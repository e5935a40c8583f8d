' Reads and writes object type groups in the TYPE_GROUPS table and keeps an ApplicationSpace's
' in-memory group tree in step. Loading returns groups keyed by GROUP_UID, optionally limited to
' those linked to one app space or not linked at all. SaveGroup inserts or updates a row, then
' rebuilds the group's place among the root groups and in its parent's children. DeleteGroup
' refuses groups still referenced, and MoveGroupToGroup changes only the stored parent reference.
Imports ISH.XMLStructure

Public Class DataTypeGroups
    Inherits Data

    Public Shared Function SelectObjectTypeGroups(ds As ISHDataSource, appSpaceId As Guid) As Dictionary(Of Guid, ObjectTypeGroup)

        Dim sql As String
        ' Guid.Empty returns every group; otherwise the left join on SEC_ASSIGN rows with XID 5
        ' keeps groups linked to this space plus groups with no link. Example: A linked to space
        ' X, B unlinked, C linked to Y; querying X returns A and B.
        If appSpaceId = Guid.Empty Then
            sql = "SELECT * FROM @schema.TYPE_GROUPS"
        Else
            sql = "SELECT T.* FROM @schema.TYPE_GROUPS AS T" & vbCrLf
            sql &= "LEFT JOIN (SELECT * FROM @schema.SEC_ASSIGN WHERE XID=5) AS SEC ON lower(T.GROUP_UID) = SEC.ID1" & vbCrLf
            sql &= "WHERE (SEC.ID2='" & appSpaceId.ToString & "' OR SEC.ID2 IS NULL)"
        End If

        Dim dt As DataTable = ds.RunQuery(DataTypeGroups.PrepareSql(sql))
        'Create List
        Dim dict As New Dictionary(Of Guid, ObjectTypeGroup)
        For Each row As DataRow In dt.Rows
            ' A GROUP_UID that appears in two joined rows makes Dictionary.Add throw.
            dict.Add(row("GROUP_UID"), ObjectTypeGroup.FromRow(row))
        Next row

        Return dict

    End Function


    Public Shared Function SelectObjectTypeGroup(ByVal ds As ISHDataSource, ByVal Id As Guid) As ObjectTypeGroup

        Dim dt As DataTable = ds.RunQuery(PrepareSql("SELECT * FROM @schema.TYPE_GROUPS WHERE GROUP_UID='" & Id.ToString & "'"))
        ' Returns Nothing when no row matches.
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            Return ObjectTypeGroup.FromRow(dt.Rows(0))
        Else
            Return Nothing
        End If

    End Function
    Public Shared Function SelectObjectTypeGroupRow(ByVal ds As ISHDataSource, ByVal Id As Guid) As DataRow
        ' Unlike SelectObjectTypeGroup there is no row check, so a missing group makes Rows(0)
        ' throw.
        Return ds.RunQuery(PrepareSql("SELECT * FROM @schema.TYPE_GROUPS WHERE GROUP_UID='" & Id.ToString & "'")).Rows(0)
    End Function
    Public Shared Function SaveGroup(ByVal ds As ISHDataSource, _
                ByVal appSpace As ApplicationSpace, _
                ByVal Id As Nullable(Of Guid), ByVal Name As String, ByVal Desc As String, ByVal Comment As String, ByVal RefGroup As Nullable(Of Guid)) As ObjectTypeGroup

        Dim sql As String
        Dim bInsert As Boolean = False
        Dim params(4) As System.Data.Common.DbParameter

        ' A missing or empty Id means insert under a new Guid. For an existing group, it is first
        ' taken out of its current parent's ChildGroups, since the parent may change, and it is
        ' added back at the end.
        If Not Id.HasValue OrElse Id.Value = Guid.Empty Then
            bInsert = True
            Id = Guid.NewGuid
        Else
            ' The group must already be in appSpace.Groups, or the indexer throws.
            Dim g As ObjectTypeGroup = appSpace.Groups(Id.Value)
            If g.Parent IsNot Nothing Then
                g.Parent.ChildGroups.Remove(Id.Value)
            End If
        End If


        params(0) = ds.GetNewParameter("@id", Id)
        params(1) = ds.GetNewParameter("@name", Name)
        ' Empty description and comment are stored as NULL; a missing or empty RefGroup stores
        ' NULL, making the group a root.
        params(2) = ds.GetNewParameter("@desc", IIf(Desc <> String.Empty, Desc, DBNull.Value))
        params(3) = ds.GetNewParameter("@comment", IIf(Comment <> String.Empty, Comment, DBNull.Value))
        params(4) = ds.GetNewParameter("@refgroup", If(RefGroup.HasValue AndAlso RefGroup.Value <> Guid.Empty, RefGroup.Value, DBNull.Value))

        If bInsert Then

            sql = "INSERT INTO @schema.TYPE_GROUPS (Group_Uid,Name,Description,Comment,Ref_Group_UId) VALUES (@id,@name,@desc,@comment,@refgroup)"
            ds.ExcecuteNonQuery(PrepareSql(sql), params)
            ' A new group is linked to this app space through a security assignment, then read
            ' back from the database into appSpace.Groups.
            Call DataSec.InsertSecAssign(ds, SecAssignEnum.TypeGroup_Appspace, Id.ToString, appSpace.Id.ToString)
            appSpace.Groups.Add(Id.Value, DataTypeGroups.SelectObjectTypeGroup(ds, Id.Value))

        Else

            sql = "UPDATE @schema.TYPE_GROUPS SET Name=@name,DESCRIPTION=@desc,COMMENT=@comment,Ref_Group_Uid=@refgroup WHERE Group_UID=@id"
            ds.ExcecuteNonQuery(PrepareSql(sql), params)
            ' An update refreshes the existing object in place, so references already held to it
            ' stay valid.
            appSpace.Groups(Id.Value).UpdateFromRow(SelectObjectTypeGroupRow(ds, Id.Value), appSpace)

        End If


        ' Without a parent the group is put into RootGroups; with one it leaves RootGroups, and
        ' the parent must already be in appSpace.Groups.
        If Not RefGroup.HasValue OrElse RefGroup.Value = Guid.Empty Then
            If Not appSpace.RootGroups.ContainsKey(Id.Value) Then
                appSpace.RootGroups.Add(Id.Value, appSpace.Groups(Id.Value))
            End If
            appSpace.Groups(Id.Value).Parent = Nothing
        Else
            If appSpace.RootGroups.ContainsKey(Id.Value) Then
                appSpace.RootGroups.Remove(Id.Value)
            End If
            appSpace.Groups(Id.Value).Parent = appSpace.Groups(RefGroup.Value)

        End If

        ' Re-adding to the parent here pairs with the removal at the start, so an update that
        ' keeps the same parent leaves one entry.
        Dim g1 As ObjectTypeGroup = appSpace.Groups(Id.Value)
        If g1.Parent IsNot Nothing Then
            g1.Parent.ChildGroups.Add(g1.Id, g1)
        End If

        Return g1


    End Function
    ''' <summary>
    ''' A group counts as used if another group names it as parent or a type belongs to it; the type
    ''' query runs only when the first finds nothing, and a Nothing result means no match.
    ''' </summary>
    Public Shared Function IsGroupUsed(ByVal ds As ISHDataSource, ByVal Id As Guid) As Boolean
        Dim res As Object = Nothing

        res = ds.GetValue(PrepareSql("SELECT REF_GROUP_UID FROM @schema.TYPE_GROUPS WHERE REF_GROUP_UID='" & Id.ToString & "'"))
        If res Is Nothing Then
            res = ds.GetValue(PrepareSql("SELECT GROUP_UID FROM @schema.TYPES WHERE GROUP_UID='" & Id.ToString & "'"))
        End If

        Return Not res Is Nothing
    End Function
    ''' <summary>
    ''' The in-use check comes first, so a referenced group raises InvalidOperationException before
    ''' anything is deleted.
    ''' </summary>
    Public Shared Sub DeleteGroup(ByVal ds As ISHDataSource, ByVal appSpace As ApplicationSpace, ByVal Id As Guid)
        If IsGroupUsed(ds, Id) Then
            Throw New InvalidOperationException("Gruppe kann nicht gelöscht werden, da diese noch verwendet wird.")
        End If
        ds.ExcecuteNonQuery(PrepareSql("DELETE FROM @schema.TYPE_GROUPS WHERE GROUP_UID='" & Id.ToString & "'"))
        ' After the row and its security link are deleted, the group is unlinked from its parent,
        ' Groups and RootGroups.
        Call DataSec.DeleteSecAssign(ds, SecAssignEnum.TypeGroup_Appspace, Id.ToString, appSpace.Id.ToString)
        Dim g As ObjectTypeGroup = appSpace.Groups(Id)
        If g.Parent IsNot Nothing Then
            g.Parent.ChildGroups.Remove(Id)
        End If
        If appSpace.Groups.ContainsKey(Id) Then appSpace.Groups.Remove(Id)
        If appSpace.RootGroups.ContainsKey(Id) Then appSpace.RootGroups.Remove(Id)

    End Sub
    Public Shared Sub MoveGroupToGroup(ByVal ds As ISHDataSource, ByVal GroupId As Guid, ByVal RefGroupId As Nullable(Of Guid))

        Dim params As New List(Of System.Data.Common.DbParameter)
        ' Nothing stores NULL, making the group a root; only the database row changes, not any
        ' in-memory group tree.
        params.Add(ds.GetNewParameter("@ref", IIf(RefGroupId.HasValue, RefGroupId, DBNull.Value)))
        params.Add(ds.GetNewParameter("@id", GroupId))

        ds.ExcecuteNonQuery(PrepareSql("UPDATE @schema.TYPE_GROUPS SET REF_GROUP_UID=@ref WHERE GROUP_UID=@id"), params.ToArray())

    End Sub

End Class

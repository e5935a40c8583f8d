Imports ISH.XMLStructure
Imports Secure.Interface
Imports TORRANOR.Framework.Core

Namespace Core

    ''' <summary>Rows of the core tables that the core tests build on, and the host's signed-in user.</summary>
    Public Module CoreData

        Public Const UserId As Integer = 7
        Public Const GroupId As Integer = 5
        Public Const EditId As Integer = 1
        Public Const DeleteId As Integer = 2

        Public Function AddAppSpace(ds As ISHDataSource, name As String, isGlobal As Boolean) As Guid
            Dim id = Guid.NewGuid
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.APPSPACES (APPSPACE_UID,NAME,TABNAME,CONTENT,IsGlobal,WEBCONTENT) VALUES (@id,@name,@name,'',@global,0)",
                                ds.GetNewParameter("@id", id), ds.GetNewParameter("@name", name), ds.GetNewParameter("@global", isGlobal))
            Return id
        End Function

        ''' <summary>Puts the user into a new group of the space.</summary>
        Public Sub GrantSpace(ds As ISHDataSource, user As Integer, group As Integer, appSpace As Guid)
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.GROUPS (ID,NAME,GROUPTYPE) VALUES (@id,'Gruppe',1)", ds.GetNewParameter("@id", group))
            AddSecAssign(ds, SecAssignEnum.User_Group, user.ToString, group.ToString)
            AddSecAssign(ds, SecAssignEnum.Appspace_Group, appSpace.ToString, group.ToString)
        End Sub

        Public Sub AddSecAssign(ds As ISHDataSource, xid As Integer, id1 As String, id2 As String)
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.SEC_ASSIGN (XID,ID1,ID2) VALUES (@xid,@id1,@id2)",
                                ds.GetNewParameter("@xid", xid), ds.GetNewParameter("@id1", id1), ds.GetNewParameter("@id2", id2))
        End Sub

        ''' <summary>
        ''' A space granted to the user's group, with the edit command granted and the delete command
        ''' not, and its security provider loaded.
        ''' </summary>
        Public Function GrantedSpace(ds As ISHDataSource) As ApplicationSpace
            Dim id = AddAppSpace(ds, "Granted", False)
            GrantSpace(ds, UserId, GroupId, id)
            For Each cmd In {New With {.Id = EditId, .Name = UICommand.Commands.EditCommand}, New With {.Id = DeleteId, .Name = UICommand.Commands.DeleteCommand}}
                ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.COMMAND (ID,NAME,TEXT,TOOLTIP) VALUES (@id,@name,@name,@name)",
                                    ds.GetNewParameter("@id", cmd.Id), ds.GetNewParameter("@name", cmd.Name))
            Next
            AddSecAssign(ds, SecAssignEnum.Command_Group, EditId.ToString, GroupId.ToString)
            Dim space As New ApplicationSpace(id, "Granted", "Granted", "", "", "", Nothing, "", False, "")
            space.SecurityProvider = New SecurityProvider(ds, space, User(UserId))
            Return space
        End Function

        ''' <summary>The host's sign-in for a user: it knows the user, the rights are TORRANOR's.</summary>
        Public Function User(id As Integer) As ISecurityProvider
            Return New ISH.PlugInLib.HostSecurityProvider(New SecureUser With {.ID = id, .Name = "User" & id, .PNR = "P" & id})
        End Function

    End Module

End Namespace

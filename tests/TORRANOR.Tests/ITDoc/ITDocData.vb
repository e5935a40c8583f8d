Imports ISH.XMLStructure
Imports TORRANOR.Framework.Core

Namespace ITDoc

    ''' <summary>Rows of the IT documentation that its tests build on.</summary>
    Public Module ITDocData

        ''' <summary>
        ''' The IT space of the core's test user, whose group sees the components' subtree, offering the location
        ''' assignment of components to rooms.
        ''' </summary>
        Public Function ITSpace(ds As ISHDataSource) As ApplicationSpace
            Core.CoreData.AddSecAssign(ds, SecTreeAssignment.TreeScope.Subtree, Core.CoreData.GroupId.ToString, "Komponenten")
            Dim space = Core.CoreData.GrantedSpace(ds)
            Dim location = FixedGUIDs.QuadrigaStandortAssignType
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.PIDX_ASSIGN_TYPES (ID,NAME,LEFT_KEY,RIGHT_KEY) VALUES (@id,@name,'HID','RKV')",
                                ds.GetNewParameter("@id", location), ds.GetNewParameter("@name", AssignTypeNames.Standort))
            space.AssignTypes.Add(location, New AssignType(location, AssignTypeNames.Standort, "Standort", AssignType.AssignSideKeyTypes.HID, AssignType.AssignSideKeyTypes.RKV, space.Id))
            Return space
        End Function

        ''' <summary>
        ''' A component under "Komponenten" with its number, IP address and system, standing in a room, of the given
        ''' type and made from the given standard device (else of a type of its own); returns its HID.
        ''' </summary>
        Public Function AddComponent(ds As ISHDataSource, number As String, ip As String, room As String, Optional type As Guid = Nothing, Optional template As Guid = Nothing) As String
            Dim uid = Guid.NewGuid, hid = "Komponenten-" & number
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.PIDX (UID,HID,HID_TYPEID,TYPE_UID,STATE,CHILDS,INTEND,NAME,REF_TEMPLATE_UID) VALUES (@uid,@hid,1,@type,10,0,2,@name,@template)",
                                ds.GetNewParameter("@uid", uid), ds.GetNewParameter("@hid", hid), ds.GetNewParameter("@name", "PC " & number),
                                ds.GetNewParameter("@type", If(type = Guid.Empty, uid, type)), ds.GetNewParameter("@template", If(template = Guid.Empty, Nothing, CObj(template))))
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.OT_IT_KOMPONENTE (UID,HID,kom_komponente,IPAdresse,kom_konfiguration) VALUES (@uid,@hid,@nr,@ip,'AP-1')",
                                ds.GetNewParameter("@uid", uid), ds.GetNewParameter("@hid", hid), ds.GetNewParameter("@nr", number), ds.GetNewParameter("@ip", ip))
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.PIDX_ASSIGNS (XID,ID1,ID2) VALUES (@xid,@hid,@room)",
                                ds.GetNewParameter("@xid", FixedGUIDs.QuadrigaStandortAssignType), ds.GetNewParameter("@hid", hid), ds.GetNewParameter("@room", room))
            Return hid
        End Function

        Public Function AddType(ds As ISHDataSource, name As String) As Guid
            Dim type = Guid.NewGuid
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.TYPES (TYPE_UID,NAME) VALUES (@type,@name)", ds.GetNewParameter("@type", type), ds.GetNewParameter("@name", name))
            Return type
        End Function

        ''' <summary>A standard device of the type, the template that components and minimum stocks refer to; returns its UID.</summary>
        Public Function AddStandardDevice(ds As ISHDataSource, name As String, type As Guid) As Guid
            Dim uid = Guid.NewGuid
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.PIDX (UID,HID,HID_TYPEID,TYPE_UID,STATE,CHILDS,INTEND,NAME) VALUES (@uid,@hid,1,@type,10,0,2,@name)",
                                ds.GetNewParameter("@uid", uid), ds.GetNewParameter("@hid", "@Standardgeraete-IT-" & name), ds.GetNewParameter("@type", type), ds.GetNewParameter("@name", name))
            Return uid
        End Function

        Public Function Component(ds As ISHDataSource, number As String) As DataRow
            Return ds.RunQuery("SELECT * FROM ISH_TORRANOR.OT_IT_KOMPONENTE WHERE kom_komponente=@nr", ds.GetNewParameter("@nr", number)).Rows(0)
        End Function

        Public Function Room(ds As ISHDataSource, hid As String) As String
            Return ds.GetValue("SELECT ID2 FROM ISH_TORRANOR.PIDX_ASSIGNS WHERE ID1=@hid", ds.GetNewParameter("@hid", hid)).ToString
        End Function

    End Module

End Namespace

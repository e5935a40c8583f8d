Imports ISH.XMLStructure

Namespace Common

    ''' <summary>Rows of the tree that the Common tests build on.</summary>
    Public Module CommonData

        ''' <summary>An active element of the tree; its level is the number of its HID's parts.</summary>
        Public Function AddElement(ds As ISHDataSource, hid As String, name As String, Optional typeUid As Guid? = Nothing) As Guid
            Dim uid = Guid.NewGuid
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.PIDX (UID,HID,HID_TYPEID,TYPE_UID,STATE,CHILDS,INTEND,NAME) VALUES (@uid,@hid,1,@type,10,0,@intend,@name)",
                                ds.GetNewParameter("@uid", uid), ds.GetNewParameter("@hid", hid), ds.GetNewParameter("@type", If(typeUid, Guid.NewGuid)),
                                ds.GetNewParameter("@intend", hid.Split("-"c).Length), ds.GetNewParameter("@name", name))
            Return uid
        End Function

        ''' <summary>An assign type (HID on the left, area on the right) with one assignment of the element to the area.</summary>
        Public Function AddAssign(ds As ISHDataSource, hid As String, rkvId As String, Optional isPlanReference As Boolean = False) As Guid
            Dim type = Guid.NewGuid
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.PIDX_ASSIGN_TYPES (ID,NAME,DISPLAY_NAME,LEFT_KEY,RIGHT_KEY,IS_PLAN_REFERENCE) VALUES (@id,'Raum','Raumzuweisung','HID','RKV',@plan)",
                                ds.GetNewParameter("@id", type), ds.GetNewParameter("@plan", isPlanReference))
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.PIDX_ASSIGNS (XID,ID1,ID2) VALUES (@xid,@hid,@rkv)",
                                ds.GetNewParameter("@xid", type), ds.GetNewParameter("@hid", hid), ds.GetNewParameter("@rkv", rkvId))
            Return type
        End Function

    End Module

End Namespace

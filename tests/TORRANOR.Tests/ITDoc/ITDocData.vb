Imports ISH.XMLStructure
Imports TORRANOR.Framework.Core

Namespace ITDoc

    ''' <summary>Rows of the IT documentation that its tests build on.</summary>
    Public Module ITDocData

        ''' <summary>A component under "Komponenten" with its number, IP address and system, standing in a room; returns its HID.</summary>
        Public Function AddComponent(ds As ISHDataSource, number As String, ip As String, room As String) As String
            Dim uid = Guid.NewGuid, hid = "Komponenten-" & number
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.PIDX (UID,HID,HID_TYPEID,STATE,CHILDS,INTEND,NAME) VALUES (@uid,@hid,1,10,0,2,@name)",
                                ds.GetNewParameter("@uid", uid), ds.GetNewParameter("@hid", hid), ds.GetNewParameter("@name", "PC " & number))
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.OT_IT_KOMPONENTE (UID,HID,kom_komponente,IPAdresse,kom_konfiguration) VALUES (@uid,@hid,@nr,@ip,'AP-1')",
                                ds.GetNewParameter("@uid", uid), ds.GetNewParameter("@hid", hid), ds.GetNewParameter("@nr", number), ds.GetNewParameter("@ip", ip))
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.PIDX_ASSIGNS (XID,ID1,ID2) VALUES (@xid,@hid,@room)",
                                ds.GetNewParameter("@xid", FixedGUIDs.QuadrigaStandortAssignType), ds.GetNewParameter("@hid", hid), ds.GetNewParameter("@room", room))
            Return hid
        End Function

    End Module

End Namespace

' Loads the assignments that link the given element HIDs to room-key (RKV) locations, in one SQL
' query. Each assignment is enriched with property, object, fmsProject, room, door and inner/outer
' room details.
Imports ISH.XMLStructure

Public Class DBLayer_ElementSheet

    Public Shared Function SelectElementAssignInfo(ds As ISHDataSource, hids() As String) As DataTable
        ' Single quotes in each HID are doubled and each HID is wrapped in quotes, so {"A'B","C"}
        ' becomes 'A''B','C' for the IN list at the end of the query.
        Dim strHIDsInDBFormat As String = "'" & Join(hids.Select(Function(hid) Replace(hid, "'", "''")).ToArray, "','") & "'"


        Dim sql As String = ""

        sql += "select assigns.HID,assigns.ASSIGN_TYPE,assigns.ASSIGN_NAME,lieg.Wirtschaftskoerper as LIEG_NAME,obj.BEZ as OBJEKT_NAME," & vbCrLf
        sql += "fms.Name as GESCHOSS_NAME,assigns.RKV_ID as RAUM_ID,qrr.NUTZUNG as RAUM_BEZ,qrr.TUERSNR as RAUM_TUERSNR," & vbCrLf
        sql += "qrr.RAUMBUCHNUMMER as RAUM_RBNR,qrr.FLAECHE as RAUM_FLAECHE,qt.TUERNUMMER," & vbCrLf
        sql += "qrr_i.NUTZUNG as RAUM_INNEN_BEZ,qrr_i.TUERSNR as RAUM_INNEN_TUERSNR,qrr_i.RKV_ID as RAUM_INNEN_ID," & vbCrLf
        sql += "qrr_a.NUTZUNG as RAUM_AUSSEN_BEZ,qrr_a.TUERSNR as RAUM_AUSSEN_TUERSNR,qrr_a.RKV_ID as RAUM_AUSSEN_ID" & vbCrLf
        sql += "from" & vbCrLf
        sql += "(" & vbCrLf
        sql += vbTab & "select " & vbCrLf
        ' The assignment type says which side, ID1 or ID2, holds the HID and which holds the RKV
        ' key. These CASE expressions give every row HID and RKV_ID columns, which are NULL when
        ' neither key names that kind.
        sql += vbTab & "case when asgt.LEFT_KEY = 'HID' then asg.ID1 else case when asgt.RIGHT_KEY='HID' then asg.ID2 else NULL END END AS HID," & vbCrLf
        sql += vbTab & "case when asgt.LEFT_KEY = 'RKV' then asg.ID1 else case when asgt.RIGHT_KEY='RKV' then asg.ID2 else NULL END END AS RKV_ID," & vbCrLf
        sql += vbTab & "asgt.ID as ASSIGN_TYPE,asgt.DISPLAY_NAME as ASSIGN_NAME" & vbCrLf
        sql += vbTab & "from ISH_torranor.PIDX_ASSIGNS as asg" & vbCrLf
        sql += vbTab & "inner join ish_torranor.PIDX_ASSIGN_TYPES as asgt on asg.XID = asgt.ID" & vbCrLf
        sql += ") as assigns" & vbCrLf
        ' Prefixes of RKV_ID walk the hierarchy: 6 characters match the property, 10 match
        ' LIEGID-OBJID of the object, and 14 match the fmsProject key.
        sql += "left join T_LIEGENSCHAFT as lieg on left(assigns.RKV_ID,6)=lieg.LIEGID" & vbCrLf
        sql += "left join T_OBJEKT as obj on LEFT(assigns.rkv_id,10)=obj.LIEGID + '-' + obj.OBJID" & vbCrLf
        sql += "left join fmsProject as fms on left(assigns.RKV_ID,14)=fms.RKV_KEY" & vbCrLf
        sql += "left join QRR_RAUM as qrr on assigns.RKV_ID = qrr.RKV_ID" & vbCrLf
        sql += "left join QRR_TUER as qt on assigns.RKV_ID = qt.RKV_ID" & vbCrLf
        sql += "left join QRR_FENSTER as qf on assigns.RKV_ID = qf.RKV_ID" & vbCrLf
        ' Inner and outer rooms come from the window row when it has a value, and otherwise from
        ' the door row.
        sql += "left join QRR_RAUM as qrr_i on case when qf.ZU_RAUM_INNEN IS NULL then qt.ZU_RAUM_INNEN else qf.ZU_RAUM_INNEN end = qrr_i.RKV_ID" & vbCrLf
        sql += "left join QRR_RAUM as qrr_a on case when qf.ZU_RAUM_AUSSEN IS NULL then qt.ZU_RAUM_AUSSEN else qf.ZU_RAUM_AUSSEN end = qrr_a.RKV_ID" & vbCrLf
        ' Only RKV keys of at least 10 characters are kept, which is long enough for the object
        ' join.
        sql = sql & "where len(isnull(assigns.rkv_id,'') ) >= 10 and assigns.HID in (" & strHIDsInDBFormat & ")" & vbCrLf

        Return ds.RunQuery(Data.PrepareSql(sql))
    End Function

End Class

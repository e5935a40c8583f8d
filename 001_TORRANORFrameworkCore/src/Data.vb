''' <summary>
''' Holds shared SQL pieces: the schema name, a bracketed column list whose names mostly carry the
''' PIDX prefix, so queries using it must alias their table as PIDX, and a pass-through to
''' ISH.BLL.FMTorranor.PrepareSql.
''' </summary>
Public Class Data

    Friend Const DbShema = "ISH_TORRANOR"

    Friend Const PIDXCols = "PIDX.[UID],PIDX.[RKV_ID],PIDX.[GEWERK_ID],PIDX.[HID],PIDX.[HID_TYPEID],PIDX.[TYPE_UID],PIDX.[STATE]," &
                            "PIDX.[CHILDS],PIDX.[INTEND],[NAME],PIDX.[DESCRIPTION],PIDX.[COMMENT],PIDX.[SERIALNR]," &
                            "PIDX.[SERIALNR2],PIDX.[AMOUNT],PIDX.[SORT_TYPE],PIDX.[SORT_EXPRESSION],PIDX.[SORT_VALUE]," &
                            "PIDX.[REF_TEMPLATE_UID]"


    Public Shared Function PrepareSql(sql As String) As String
        Return ISH.BLL.FMTorranor.PrepareSql(sql)
    End Function

End Class

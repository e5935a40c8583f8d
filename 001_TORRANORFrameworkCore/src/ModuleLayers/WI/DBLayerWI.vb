Imports System.Data.SqlClient
Imports System.Text
Imports ISH.XMLStructure.ISHDataSource
Imports ISH.BLL
Imports ISH.PM
Imports System.Data.Common
Imports ISH.XMLStructure
Imports System.Threading

Namespace ModuleLayers.WI
Public Class DBLayerWI
    Inherits Data

#Region "Werte fuer PM-Event"

    ''' <summary>
    ''' Range name passed to every PM event created or aborted in this class. Event names are built
    ''' as "Maintain_" plus the creator type of the instance, for example "Maintain_MAN" or
    ''' "Maintain_REF".
    ''' </summary>
    Public Const PMRange As String = "WI"
    Public Const PMSubRange As String = "Maintain"

#End Region

    ''' <summary>
    ''' Returns the current user's ID from the plug-in security provider. It returns 0 when there is
    ''' no provider, no current user, or any exception while reading them. Methods that treat a
    ''' UserID of 0 as "use the current user" therefore store 0 in that case.
    ''' </summary>
    Private Shared ReadOnly Property UID() As Integer
        Get
            Dim UserID As Integer = 0
            Try
                If Not _
                    ISH.PlugInLib.PlugInManager.Instance.SecurityProvider Is Nothing AndAlso Not _
                    ISH.PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser Is Nothing Then
                    UserID = ISH.PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID
                End If
            Catch ex As Exception

            End Try
            Return UserID
        End Get
    End Property

    ' ######################################################################################################
    ' ### Wartungsdefinitionen
    ' ######################################################################################################

    ' -------------------------------------------------------------------------------------------------
    ' SelectMaintainDefinition
    ' -------------------------------------------------------------------------------------------------
    Public Shared Function SelectMaintainDefinition(ByVal ds As ISHDataSource, ByVal defUid As System.Guid) As DataRow
        ' Returns the first matching row, or Nothing when there is none. DEF_UID is the key, so at
        ' most one row is expected. IsDefinitionManual indexes the result without a check, so it
        ' needs an existing definition.
        Dim sql As String = "SELECT * FROM @schema.OT_MT_DEFINITIONS WHERE DEF_UID=@mtid"
        Dim dt As DataTable = ds.RunQuery(PrepareSql(sql), ds.GetNewParameter("@mtid", defUid))
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        Else
            Return Nothing
        End If
    End Function

    ' -------------------------------------------------------------------------------------------------
    ' SelectSubMaintainDefinition
    ' -------------------------------------------------------------------------------------------------
    Public Shared Function SelectSubMaintainDefinition(ByVal ds As ISHDataSource, ByVal parentDefUid As System.Guid) As DataTable
        ' Child definitions are those whose PARENT_DEF_UID points at the given definition. Only
        ' one level is returned; grandchildren need another call with each child's DEF_UID.
        Dim sql As String = "SELECT * FROM @schema.OT_MT_DEFINITIONS WHERE PARENT_DEF_UID=@mtid"
        Return ds.RunQuery(PrepareSql(sql), ds.GetNewParameter("@mtid", parentDefUid))
    End Function

    ' -------------------------------------------------------------------------------------------------
    ' SelectAllMaintainDefinitions
    ' -------------------------------------------------------------------------------------------------
    Public Shared Function SelectAllMaintainDefinitions(ByVal ds As ISHDataSource, ByVal showSingleMaintain As Boolean, ByVal showUnused As Boolean, ByVal appSpaceUid As system.Guid) As DataTable
        ' Builds the definition list from MT_DEF_LIST, restricted to one app space. The left join
        ' on SEC_ASSIGN rows with XID 9 keeps a definition when it has no such row (SEC.ID2 is
        ' NULL) or when one of its rows has ID2 equal to appSpaceUid.
        Dim sql As String = "SELECT * FROM @schema.MT_DEF_LIST" & vbCrLf
        sql &= "LEFT JOIN ISH_TORRANOR.SEC_ASSIGN as SEC ON DEF_UID = SEC.ID1 and SEC.XID=9" & vbCrLf
        ' When showSingleMaintain is set, only non-global definitions (IS_GLOBAL = 0) are listed;
        ' otherwise only global ones. The two kinds are never listed together.
        sql &= "WHERE IS_GLOBAL " & If(showSingleMaintain, " = 0 ", " <> 0 ") & vbCrLf
        sql &= "AND (SEC.ID2 IS NULL OR SEC.ID2 = @appid)" & vbCrLf
        ' Hiding unused definitions relies on the view's ASSIGN_COUNT being NULL for definitions
        ' that have no assignment.
        If Not showUnused Then
            sql &= " AND NOT ASSIGN_COUNT IS NULL" & vbCrLf
        End If
        sql &= "ORDER BY MTTYPE_TYPENAME,MTGRUNDLAGE_NAME,NAME,ITYPE_INTERVALLNAME" & vbCrLf
        Return ds.RunQuery(PrepareSql(sql), ds.GetNewParameter("@appid", appSpaceUid))
    End Function

    ' -------------------------------------------------------------------------------------------------
    ' InsertMaintainDefinition
    ' -------------------------------------------------------------------------------------------------
    Public Shared Function InsertMaintainDefinition(ByVal ds As ISHDataSource, ByVal parentId As Nullable(Of system.Guid),
                                                    ByVal isGroup As Boolean, ByVal isGlobal As Boolean, ByVal Name As String,
                                                    ByVal Description As String, ByVal Comment As String, ByVal category As String,
                                                    ByVal defType As Integer, ByVal Number As String, ByVal Grundlage As Integer,
                                                    ByVal intervall As Integer, ByVal intervallTypeId As Integer,
                                                    ByVal gueltVon As Nullable(Of Date), ByVal gueltBis As Nullable(Of Date), ByVal gueltBemerkung As String,
                                                    ByVal choiceType As Nullable(Of Guid), ByVal choiceTypeDesc As String,
                                                    ByVal userDefinedAction As Nullable(Of Guid), ByVal continueOnExceeded As Nullable(Of Boolean),
                                                    ByVal userId As Integer) As system.Guid
        ' The key is generated here, not by the database, and returned so the caller can attach
        ' assignments or sub-definitions right away.
        Dim newGuid As Guid = Guid.NewGuid
        Dim manager As New InsertUpateManager(ds, "ish_torranor.ot_mt_definitions")
        manager.AddDataParameter("DEF_UID", newGuid)
        ' Nullable arguments become DBNull so the column receives SQL NULL. A missing parentId
        ' makes this a top-level definition.
        manager.AddDataParameter("PARENT_DEF_UID", If(parentId.HasValue, parentId.Value, DBNull.Value))
        manager.AddDataParameter("IS_GROUP", isGroup)
        manager.AddDataParameter("IS_GLOBAL", isGlobal)
        manager.AddDataParameter("DEF_TYPE_ID", defType)
        manager.AddDataParameter("NAME", Name)
        manager.AddDataParameter("DESCRIPTION", Description)
        manager.AddDataParameter("COMMENT", Comment)
        manager.AddDataParameter("NUMBER", Number)
        manager.AddDataParameter("CATEGORY", category)
        manager.AddDataParameter("GRUNDLAGE_ID", Grundlage)
        manager.AddDataParameter("INTERVALL", intervall)
        manager.AddDataParameter("INTERVALL_TYPE_ID", intervallTypeId)
        manager.AddDataParameter("GUELT_VON", If(gueltVon.HasValue, gueltVon, DBNull.Value))
        manager.AddDataParameter("GUELT_BIS", If(gueltBis.HasValue, gueltBis, DBNull.Value))
        manager.AddDataParameter("GUELT_BEM", gueltBemerkung)
        manager.AddDataParameter("CHOICE_TYPE", If(choiceType.HasValue, choiceType, DBNull.Value))
        ' An empty description is stored as NULL, not as empty text. In VB a Nothing string also
        ' compares equal to String.Empty, so it is stored as NULL too.
        manager.AddDataParameter("CHOICE_TYPE_DESC", If(choiceTypeDesc = String.Empty, DBNull.Value, choiceTypeDesc))
        manager.AddDataParameter("USERDEFINED_ACTION", If(userDefinedAction.HasValue, userDefinedAction, DBNull.Value))
        manager.AddDataParameter("CONTINUE_ON_EXCEEDED", If(continueOnExceeded.HasValue, continueOnExceeded, DBNull.Value))
        ' Creator and last changer are set to the same user and the same moment, so a fresh row
        ' has CRDAT equal to CHDAT.
        manager.AddDataParameter("CRUID", userId)
        manager.AddDataParameter("CRDAT", Date.Now)
        manager.AddDataParameter("CHUID", userId)
        manager.AddDataParameter("CHDAT", Date.Now)
        manager.PerformInsert()
        Return newGuid
    End Function

    ' -------------------------------------------------------------------------------------------------
    ' UpdateMaintainDefinition
    ' -------------------------------------------------------------------------------------------------
    Public Shared Sub UpdateMaintainDefinition(ByVal ds As ISHDataSource, ByVal dr As DataRow, ByVal userId As Integer)
        ' Writes every editable column from the row back, keyed by DEF_UID. IS_GLOBAL and the
        ' creator columns are not written, so they keep their insert values. The row must carry
        ' every column named here; DBNull values are written as NULL.
        Dim manager As New InsertUpateManager(ds, "ish_torranor.ot_mt_definitions")
        manager.AddDataParameter("PARENT_DEF_UID", dr("PARENT_DEF_UID"))
        manager.AddDataParameter("IS_GROUP", dr("IS_GROUP"))
        manager.AddDataParameter("DEF_TYPE_ID", dr("DEF_TYPE_ID"))
        manager.AddDataParameter("NAME", dr("NAME"))
        manager.AddDataParameter("DESCRIPTION", dr("DESCRIPTION"))
        manager.AddDataParameter("COMMENT", dr("COMMENT"))
        manager.AddDataParameter("NUMBER", dr("NUMBER"))
        manager.AddDataParameter("CATEGORY", dr("CATEGORY"))
        manager.AddDataParameter("GRUNDLAGE_ID", dr("GRUNDLAGE_ID"))
        manager.AddDataParameter("INTERVALL", dr("INTERVALL"))
        manager.AddDataParameter("INTERVALL_TYPE_ID", dr("INTERVALL_TYPE_ID"))
        manager.AddDataParameter("GUELT_VON", dr("GUELT_VON"))
        manager.AddDataParameter("GUELT_BIS", dr("GUELT_BIS"))
        manager.AddDataParameter("GUELT_BEM", dr("GUELT_BEM"))
        manager.AddDataParameter("CHOICE_TYPE", dr("CHOICE_TYPE"))
        manager.AddDataParameter("CHOICE_TYPE_DESC", dr("CHOICE_TYPE_DESC"))
        manager.AddDataParameter("USERDEFINED_ACTION", dr("USERDEFINED_ACTION"))
        manager.AddDataParameter("CONTINUE_ON_EXCEEDED", dr("CONTINUE_ON_EXCEEDED"))
        manager.AddDataParameter("CHUID", userId)
        manager.AddDataParameter("CHDAT", Date.Now)
        manager.AddWhereParameter("DEF_UID", dr("DEF_UID"))
        manager.PerformUpdate()
    End Sub

    ' -------------------------------------------------------------------------------------------------
    ' DeleteMaintainDefinition
    ' -------------------------------------------------------------------------------------------------
    Public Shared Sub DeleteMaintainDefinition(ByVal ds As ISHDataSource, ByVal defUid As Guid)
        ' Deletes the definition row, then every assignment row that referenced it. Both
        ' statements use the same DEF_UID value.
        Dim sql As String = "DELETE FROM @schema.OT_MT_DEFINITIONS WHERE DEF_UID=@defuid"
        ds.ExcecuteNonQuery(PrepareSql(sql), ds.GetNewParameter("@defuid", defUid))
        sql = "DELETE FROM @schema.OT_MT_ASSIGN WHERE DEF_UID=@defuid"
        ds.ExcecuteNonQuery(PrepareSql(sql), ds.GetNewParameter("@defuid", defUid))
    End Sub

    ' -------------------------------------------------------------------------------------------------
    ' HasDefinitionInstances
    ' -------------------------------------------------------------------------------------------------
    Public Shared Function HasDefinitionInstances(ByVal ds As ISHDataSource, ByVal defUid As Guid) As Boolean
        ' Counts instances in any state across all assignments of the definition. The join through
        ' OT_MT_ASSIGN is what links an instance, which only knows its ASSIGN_UID, to its
        ' definition. The schema is written out, so PrepareSql is not needed.
        Dim sql As String = "select count(ins.id) from ish_torranor.OT_MT_INSTANCES ins" & vbCrLf
        sql &= "inner join ish_torranor.OT_MT_ASSIGN asg On ins.ASSIGN_UID = asg.ASSIGN_UID" & vbCrLf
        sql &= "where asg.DEF_UID=@defuid" & vbCrLf
        Dim val = ds.GetValue(sql, ds.GetNewParameter("@defuid", defUid))
        ' The count comes back as Object. Nothing counts as no instances; any positive count
        ' returns true.
        Return Not val Is Nothing AndAlso val > 0
    End Function

    ' -------------------------------------------------------------------------------------------------
    ' HasAssignInstances
    ' -------------------------------------------------------------------------------------------------
    Public Shared Function HasAssignInstances(ByVal ds As ISHDataSource, ByVal assignUid As Guid) As Boolean
        Dim sql As String
        ' Unlike HasDefinitionInstances, this counts only instances with STATE 10, and only for
        ' the one assignment.
        sql = "select count(ins.id) from ish_torranor.OT_MT_INSTANCES ins" & vbCrLf
        sql &= "inner join ish_torranor.OT_MT_ASSIGN asg On ins.ASSIGN_UID = asg.ASSIGN_UID" & vbCrLf
        sql &= "where ins.STATE=10 and asg.ASSIGN_UID=@assignuid" & vbCrLf
        Dim val = ds.GetValue(PrepareSql(sql), ds.GetNewParameter("@assignuid", assignUid))
        Return Not val Is Nothing AndAlso val > 0
    End Function

    ''' <summary>
    ''' Check if istances exist for limited to PIDX_UID
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="assignUid">assignId</param>
    ''' <param name="pidxUid">PIDX-UID</param>
    ''' <returns></returns>
    Public Shared Function HasAssignInstances(ByVal ds As ISHDataSource, ByVal assignUid As Guid, ByVal pidxUid As Guid) As Boolean
        Dim sql As String
        ' Same STATE 10 count, but also joined to PIDX by HID, so only instances on the element
        ' with the given PIDX UID count.
        sql = "select count(ins.id) from ish_torranor.OT_MT_INSTANCES ins" & vbCrLf
        sql &= "inner join ish_torranor.OT_MT_ASSIGN asg On ins.ASSIGN_UID = asg.ASSIGN_UID" & vbCrLf
        sql &= "inner join ish_torranor.PIDX p on ins.HID = p.HID" & vbCrLf
        sql &= "where ins.STATE=10 and asg.ASSIGN_UID=@assignuid and p.[uid]=@pidxuid" & vbCrLf
        Dim val = ds.GetValue(PrepareSql(sql), ds.GetNewParameter("@assignuid", assignUid), ds.GetNewParameter("@pidxuid", pidxUid))
        Return Not val Is Nothing AndAlso val > 0
    End Function

    ' -------------------------------------------------------------------------------------------------
    ' HasDefinitionAssigns
    ' -------------------------------------------------------------------------------------------------
    Public Shared Function HasDefinitionAssigns(ByVal ds As ISHDataSource, ByVal defUid As Guid, ByVal ParamArray excludeAssign() As Guid) As Boolean
        ' Loads all assignments of the definition and counts those whose ASSIGN_UID is not in
        ' excludeAssign. With no exclusions, any assignment makes the result true. Example: a
        ' definition with assignments A and B, called with A excluded, still returns true because
        ' of B.
        Dim anz As Integer = 0
        Dim dt As DataTable = ds.RunQuery(PrepareSql("SELECT * FROM @schema.OT_MT_ASSIGN WHERE DEF_UID=@defuid"), ds.GetNewParameter("@defuid", defUid))
        For Each dr As DataRow In dt.Rows
            Dim excludeMatch As Boolean = False
            For Each exclude In excludeAssign
                If dr("ASSIGN_UID") = exclude Then
                    excludeMatch = True
                    Exit For
                End If
            Next
            If Not excludeMatch Then
                anz += 1
            End If
        Next
        Return anz > 0
    End Function

    ' -------------------------------------------------------------------------------------------------
    ' IsDefinitionManual
    ' -------------------------------------------------------------------------------------------------
    Public Shared Function IsDefinitionManual(ByVal ds As ISHDataSource, ByVal defUid As Guid) As Object
        ' The definition must exist, because its row is indexed directly. The result is the
        ' negated IS_GLOBAL value returned as Object, so a global definition yields False.
        Dim def As DataRow = SelectMaintainDefinition(ds, defUid)
        Return Not def("IS_GLOBAL")
    End Function

    ' ######################################################################################################
    ' ### Wartungszuweisungen
    ' ######################################################################################################

    ' -------------------------------------------------------------------------------------------------
    ' SelectMaintainAssign
    ' -------------------------------------------------------------------------------------------------
    Public Shared Function SelectMaintainAssign(ByVal ds As ISHDataSource, ByVal assignUid As Guid) As System.Data.DataRow
        ' Single-row lookup by ASSIGN_UID; returns Nothing when the assignment does not exist.
        Dim dt As DataTable = ds.RunQuery(PrepareSql("SELECT * FROM @schema.OT_MT_ASSIGN WHERE ASSIGN_UID=@assignUid"), ds.GetNewParameter("@assignuid", assignUid))
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        Else
            Return Nothing
        End If
    End Function

    ' -------------------------------------------------------------------------------------------------
    ' SelectIntervallTypeConfig
    ' -------------------------------------------------------------------------------------------------
    Public Shared Function SelectIntervallTypeConfig(ByVal ds As ISHDataSource, intervallType As Integer) As String
        ' Reads the configuration text of one interval type. The ID is concatenated into the SQL
        ' as an integer, and an empty config comes back as "". CalculateNextDate and
        ' CalculateNextLast read it as a seven-character weekday mask.
        Dim config As Object = ""
        config = ds.GetValue(PrepareSql("SELECT Config FROM @schema.OT_MT_INTERVALLTYPES WHERE ID=" & intervallType))
        Return If(config = String.Empty, "", config)
    End Function

    ' -------------------------------------------------------------------------------------------------
    ' IsAssignDeactivated
    ' -------------------------------------------------------------------------------------------------
    Public Shared Function IsAssignDeactivated(ByVal ds As ISHDataSource, ByVal assignUid As Guid, ByVal hid As String) As Boolean
        ' The HID is first resolved to its PIDX element, because deactivation is stored per
        ' assignment and element. Only the existence of a row in OT_MT_ASSIGN_DEACT for this pair
        ' decides the result.
        Dim pidx As PIDXEntry = DataElements.SelectElement(ds, New HID(hid), "")
        Dim sql As String = "SELECT ASSIGN_UID FROM @schema.OT_MT_ASSIGN_DEACT WHERE ASSIGN_UID=@assignuid AND PIDX_UID=@pidxuid"
        Return ds.GetValue(PrepareSql(sql), ds.GetNewParameter("@assignuid", assignUid), ds.GetNewParameter("@pidxuid", pidx.GUID)) IsNot Nothing
    End Function

    ' -------------------------------------------------------------------------------------------------
    ' DeactivateAssign
    ' -------------------------------------------------------------------------------------------------
    Public Shared Sub DeactivateAssign(ByVal ds As ISHDataSource, ByVal assignUid As Guid, ByVal hid As String)
        ' Switches the assignment off for one element by adding an ASSIGN_UID/PIDX_UID row.
        ' IsAssignDeactivated and ReactivateAssign look up the same pair.
        Dim pidx As PIDXEntry = DataElements.SelectElement(ds, New HID(hid), "")
        Dim sql As String = "INSERT INTO @schema.OT_MT_ASSIGN_DEACT (ASSIGN_UID,PIDX_UID) VALUES (@assignuid,@pidxuid)"
        ds.ExcecuteNonQuery(PrepareSql(sql), ds.GetNewParameter("@assignuid", assignUid), ds.GetNewParameter("@pidxuid", pidx.GUID))
    End Sub

    ' -------------------------------------------------------------------------------------------------
    ' ReactivateAssign
    ' -------------------------------------------------------------------------------------------------
    Public Shared Sub ReactivateAssign(ByVal ds As ISHDataSource, ByVal assignUid As Guid, ByVal hid As String)
        Dim pidx As PIDXEntry = DataElements.SelectElement(ds, New HID(hid), "")
        ' Removes every deactivation row for the pair, after which IsAssignDeactivated returns
        ' false for it.
        Dim sql As String = "DELETE FROM @schema.OT_MT_ASSIGN_DEACT WHERE ASSIGN_UID=@assignuid AND PIDX_UID=@pidxuid"
        ds.ExcecuteNonQuery(PrepareSql(sql), ds.GetNewParameter("@assignuid", assignUid), ds.GetNewParameter("@pidxuid", pidx.GUID))
    End Sub

    ' -------------------------------------------------------------------------------------------------
    ' SelectTypeAssignedDefinitions
    ' -------------------------------------------------------------------------------------------------
    Public Shared Function SelectTypeAssignedDefinitions(ByVal ds As ISHDataSource, ByVal typeUid As Guid) As DataTable
        ' Returns type-level assignments only. Those have PIDX_UID NULL, while element-specific
        ' assignments carry a PIDX_UID.
        Dim sql As String = "select * from ish_torranor.MT_def_assign_list" & vbCrLf &
        "where type_uid = @typeuid and PIDX_UID is NULL" & vbCrLf &
        "order by MTTYPE_TYPENAME,NAME,DESCRIPTION,COMMENT"
        Return ds.RunQuery(PrepareSql(sql), ds.GetNewParameter("@typeuid", typeUid))
    End Function

    ' -------------------------------------------------------------------------------------------------
    ' SelectTypeAssignedDefinitionsList
    ' -------------------------------------------------------------------------------------------------
    Public Shared Function SelectTypeAssignedDefinitionsList(ByVal ds As ISHDataSource, ByVal typeUid As Guid, ByVal appSpaceUid As system.Guid) As DataTable
        Dim sql As String

        sql = "select " & vbCrLf
        ' DEF_ASSIGNED is 1 when the subquery found an assignment of the definition to the given
        ' type, otherwise 0, and ASSIGN_UID is NULL on unassigned rows. Every global definition
        ' visible in the app space appears, with assigned ones sorted first so a picker can show
        ' current choices on top.
        sql &= "case when assiged.TYPE_UID is null then 0 else 1 end AS DEF_ASSIGNED,assiged.ASSIGN_UID,list.*" & vbCrLf
        sql &= "from ish_torranor.MT_DEF_LIST as list" & vbCrLf
        sql &= "Left Join" & vbCrLf
        sql &= "(" & vbCrLf
        sql &= "		select TYPE_UID,DEF_UID,ASSIGN_UID from ish_torranor.OT_MT_ASSIGN" & vbCrLf
        sql &= "		where TYPE_UID=@typeuid" & vbCrLf
        sql &= ") as assiged on list.DEF_UID = assiged.DEF_UID" & vbCrLf
        ' Same app-space rule as SelectAllMaintainDefinitions: the definition has no XID 9 row, or
        ' has one whose ID2 is appSpaceUid.
        sql &= "LEFT JOIN ISH_TORRANOR.SEC_ASSIGN as SEC ON list.DEF_UID = SEC.ID1 and SEC.XID=9" & vbCrLf
        sql &= "where list.is_global <> 0 and (SEC.ID2 IS NULL OR SEC.ID2 = @appid)" & vbCrLf
        sql &= "order by DEF_ASSIGNED desc, list.NAME,list.DESCRIPTION,list.COMMENT" & vbCrLf

        Return ds.RunQuery(PrepareSql(sql), ds.GetNewParameter("@typeuid", typeUid), ds.GetNewParameter("@appid", appSpaceUid))
    End Function

    ' -------------------------------------------------------------------------------------------------
    ' SelectDefinitionAssigns
    ' -------------------------------------------------------------------------------------------------
    Public Shared Function SelectDefinitionAssigns(ByVal ds As ISHDataSource, ByVal defUid As Guid) As DataTable
        ' The schema is written out, so the query runs without PrepareSql. It returns all
        ' assignments of the definition, type-level and element-level alike.
        Dim sql As String = "select * from ish_torranor.OT_MT_ASSIGN where def_uid=@defuid"
        Return ds.RunQuery(sql, ds.GetNewParameter("@defuid", defUid))
    End Function

    ' ######################################################################################################
    ' ### Typen
    ' ######################################################################################################

    ' -------------------------------------------------------------------------------------------------
    ' SelectMaintainTypes
    ' -------------------------------------------------------------------------------------------------
    Public Shared Function SelectMaintainTypes(ByVal ds As ISHDataSource, ByVal appSpace As ApplicationSpace) As DataTable
        ' The inner query tags every maintenance type with its XID 8 security rows. AsTypeCount is
        ' not tied to the outer row: it counts how many type IDs are assigned to the requested app
        ' space in total. If that count is 0, the app space has no type list of its own and only
        ' types without any XID 8 row are shown. Once it is positive, only types assigned to this
        ' app space appear. Both sides of each comparison go through lower(), so the letter case
        ' of GUID text does not matter.
        Dim sql As String = "select ID, TypeName from (" & vbCrLf
        sql &= vbTab & "SELECT t.*, lower(asg.id2) id2, (select isnull(count(ID),0) from ISH_TORRANOR.SEC_ASSIGN where xid=8 and lower(id2)=lower(@appspace) and convert(nvarchar(max),id1) in (select convert(nvarchar(max),ID) from ISH_TORRANOR.OT_MT_TYPES)) as AsTypeCount" & vbCrLf
        sql &= vbTab & "FROM @schema.OT_MT_TYPES as t" & vbCrLf
        ' The join is not limited to one app space, so a type assigned to several spaces yields
        ' one row per space. The outer WHERE keeps at most the one row matching @appspace.
        sql &= vbTab & "left JOIN @schema.SEC_ASSIGN as asg ON asg.id1 = lower(t.id) and asg.xid=8 --and lower(asg.id2)=lower(@appspace)" & vbCrLf
        sql &= ") as x " & vbCrLf
        sql &= "WHERE (x.AsTypeCount = 0 and x.Id2 is null) or (x.AsTypeCount > 0 and x.Id2 = lower(@appspace))" & vbCrLf
        sql &= "order by TypeName" & vbCrLf

        Return ds.RunQuery(PrepareSql(sql), ds.GetNewParameter("@appspace", appSpace.Id))
    End Function

    ' ######################################################################################################
    ' ### Grundlagen
    ' ######################################################################################################

    Public Shared Function SelectMaintainGrundlagen(ByVal ds As ISHDataSource) As DataTable
        ' Full, unordered list of OT_MT_GRUNDLAGEN rows, typically used to fill a selection list.
        Dim sql As String = "SELECT * FROM @schema.OT_MT_GRUNDLAGEN"
        Return ds.RunQuery(PrepareSql(sql))
    End Function

    ''' <summary>
    ''' Lists all object types with their group name. The left join keeps types without a group,
    ''' with a NULL Gruppenname; SQL Server orders NULL first in ascending order, so they appear at
    ''' the top.
    ''' </summary>
    Public Shared Function SelectAllObjectTypes(ByVal ds As ISHDataSource) As DataTable
        Dim sql As String = "SELECT TGR.NAME as [Gruppenname], TYP.TYPE_UID, TYP.NAME as [Typename], TYP.DESCRIPTION FROM @schema.TYPES AS TYP" & vbCrLf
        sql &= "LEFT JOIN @schema.TYPE_GROUPS AS TGR ON TGR.GROUP_UID=TYP.GROUP_UID" & vbCrLf
        sql &= "ORDER BY TGR.NAME,TYP.NAME"
        Return ds.RunQuery(PrepareSql(sql))
    End Function

    Public Shared Function SelectMTIntervallTypes(ByVal ds As ISHDataSource) As DataTable
        ' Interval types are returned in their configured SORT order, not by ID.
        Dim sql As String = "SELECT * FROM @schema.OT_MT_INTERVALLTYPES ORDER BY SORT"
        Return ds.RunQuery(PrepareSql(sql))
    End Function

    Public Shared Function SelectDefinitionAssignedTypes(ByVal ds As ISHDataSource, defUid As Guid) As DataTable

        Dim sql As String = ""

        ' Lists every type the definition is assigned to, with group name and description. Types
        ' without a group are shown under "(Allgemein)" through isnull.
        sql &= "select isnull(tg.NAME,'(Allgemein)') as GROUP_NAME,t.NAME as TYPE_NAME,t.DESCRIPTION as TYPE_DESC, " & vbCrLf
        sql &= "asg.*" & vbCrLf
        sql &= "from ish_torranor.MT_DEF_ASSIGN_LIST asg" & vbCrLf
        sql &= "inner join ish_torranor.TYPES as t on asg.TYPE_UID = t.TYPE_UID" & vbCrLf
        sql &= "left join ish_torranor.TYPE_GROUPS as tg on t.GROUP_UID = tg.GROUP_UID" & vbCrLf
        sql &= "WHERE asg.DEF_UID=@defid" & vbCrLf
        sql &= "ORDER BY GROUP_NAME,T.NAME" & vbCrLf

        Return ds.RunQuery(PrepareSql(sql), ds.GetNewParameter("@defid", defUid))
    End Function

    Public Shared Function SelectDefinitionAssignedTypesList(ByVal ds As ISHDataSource, defUid As Guid) As DataTable

        Dim sql As String = ""
        sql &= "select " & vbCrLf
        ' Lists all types and sets TYPE_ASSIGNED to 1 on those with a type-level assignment to the
        ' given global definition. The subquery skips element assignments (pidx_uid set), so those
        ' never mark a type. Assigned types sort first, then by group and name.
        sql &= "case when assigned.TYPE_UID is null then 0 else 1 end as TYPE_ASSIGNED,assigned.ASSIGN_UID," & vbCrLf
        sql &= "isnull(g.NAME,'(Allgemein)') as GROUP_NAME, g.GROUP_UID, t.*" & vbCrLf
        sql &= "from ish_torranor.TYPES as t" & vbCrLf
        sql &= "left join ish_torranor.TYPE_GROUPS as g on t.GROUP_UID = g.GROUP_UID" & vbCrLf
        sql &= "Left Join" & vbCrLf
        sql &= "(" & vbCrLf
        sql &= "		Select List.TYPE_UID,ASSIGN_UID" & vbCrLf
        sql &= "		from ish_torranor.MT_DEF_ASSIGN_LIST as list" & vbCrLf
        sql &= "		where list.pidx_uid is null and list.is_global <> 0 -- nur TypeUid zuweisungen" & vbCrLf
        sql &= "		and list.DEF_UID = @defuid" & vbCrLf
        sql &= ") as assigned on t.TYPE_UID = assigned.TYPE_UID" & vbCrLf
        sql &= "order by TYPE_ASSIGNED desc, GROUP_NAME, t.NAME" & vbCrLf

        Return ds.RunQuery(PrepareSql(sql), ds.GetNewParameter("@defuid", defUid))
    End Function

    ' ######################################################################################################
    ' ### Wartungsinstanzen
    ' ######################################################################################################

    Public Shared Function SelectMaintainDefinitionAndAssign(ByVal ds As ISHDataSource, ByVal assignUid As Guid, ByVal HID As String) As DataRow
        ' TOP 1 means the row count is 0 or 1. InsertMaintainInstance, UpdateMaintainInstanceState
        ' and GetWIParamFromInstance index the result without a Nothing check, so the view must
        ' contain the assignment/element pair they pass.
        Dim dt As DataTable = ds.RunQuery(PrepareSql("SELECT TOP 1 * FROM @schema.MT_LIST_ROOT_DETAIL where ASSIGN_UID=@assignuid and PIDX_HID=@hid"),
                                          ds.GetNewParameter("@assignuid", assignUid), ds.GetNewParameter("@hid", HID))
        If dt.Rows.Count = 1 Then
            Return dt.Rows(0)
        Else
            Return Nothing
        End If
    End Function

    Public Shared Function IsMaintainGueltig(ByVal ds As ISHDataSource, ByVal defUid As Guid, ByVal mtDate As DateTime) As Boolean
        ' Both bounds are inclusive, and a NULL bound is open. Example: with GUELT_VON on the
        ' first of a month and GUELT_BIS NULL, any mtDate on or after that day is valid. The CASE
        ' yields 1 or 0 and only 1 counts; an unknown definition returns no row and so counts as
        ' not valid.
        Dim sql As String = "SELECT case when (guelt_von is null or @mtDate >= guelt_von) and (guelt_bis is null or @mtdate <= guelt_bis)" & vbCrLf
        sql &= "then 1 else 0 end as gueltig" & vbCrLf
        sql &= "FROM @schema.OT_MT_DEFINITIONS WHERE DEF_UID = @defuid "
        Return ds.GetValue(PrepareSql(sql), ds.GetNewParameter("@defuid", defUid), ds.GetNewParameter("@mtdate", mtDate)) = 1
    End Function


    Public Shared Function SelectCombinedMTDefList(ByVal ds As ISHDataSource, ByVal appSpace As ApplicationSpace) As DataTable
        ' Builds one flat list for a tree view from three UNION ALL branches, tagged by IconType:
        ' 'DEF' rows for assignments of global definitions, 'TG' rows for type groups, and 'TY'
        ' rows for types. A UNION takes its column names from the first branch, so the second and
        ' third columns of the TG and TY branches become ID and ParentId despite their own
        ' aliases.
        Dim sql As String = "select * from ("

        sql &= "--################### WARTUNGSDEFINITIONEN ########################" & vbCrLf
        sql &= "select " & vbCrLf
        sql &= "'DEF' as IconType," & vbCrLf
        sql &= "asg.[ASSIGN_UID] AS ID" & vbCrLf
        ' A definition node hangs below its parent definition when it has one; otherwise it hangs
        ' below the type its assignment points at.
        sql &= ",case when def.[PARENT_DEF_UID] is null then asg.TYPE_UID else def.PARENT_DEF_UID end as ParentId," & vbCrLf & vbCrLf
        sql &= "def.[DEF_UID]" & vbCrLf
        sql &= ",def.[PARENT_DEF_UID]" & vbCrLf
        sql &= ",def.[IS_GROUP]" & vbCrLf
        sql &= ",def.[IS_GLOBAL]" & vbCrLf
        sql &= ",def.[DEF_TYPE_ID]" & vbCrLf
        sql &= ",DEFTYPE.TypeName as [DEF_TYPE_NAME]" & vbCrLf
        sql &= ",def.[NAME]" & vbCrLf
        sql &= ",def.[DESCRIPTION]" & vbCrLf
        sql &= ",def.[COMMENT]" & vbCrLf
        sql &= ",def.[NUMBER]" & vbCrLf
        sql &= ",def.[GRUNDLAGE_ID]" & vbCrLf
        sql &= ",gl.NAME as [GRUNDLAGE_NAME]" & vbCrLf
        sql &= ",def.CATEGORY" & vbCrLf
        sql &= ",def.[INTERVALL]" & vbCrLf
        sql &= ",def.[INTERVALL_TYPE_ID]" & vbCrLf
        sql &= ",itype.IntervallName" & vbCrLf
        sql &= ",def.[GUELT_VON]" & vbCrLf
        sql &= ",def.[GUELT_BIS]" & vbCrLf
        sql &= ",def.[GUELT_BEM]" & vbCrLf
        sql &= ",def.[OLD_DEF_ID]" & vbCrLf
        sql &= ",def.[OLD_ASG_ID]" & vbCrLf
        sql &= ",def.[CHOICE_TYPE]" & vbCrLf
        sql &= ",def.[CHOICE_TYPE_DESC]" & vbCrLf
        ' Translates the two known CHOICE_TYPE GUIDs into display text; any other value yields
        ' NULL.
        sql &= ",case def.[CHOICE_TYPE] when NULL then NULL when '2B38D2C4-333B-4F56-A728-EDDB4CEA6FF1' then 'Auswahl' when '65B9A76C-3180-41A7-B1E0-5677420F518D' then 'Verpflichtend' end as CHOICE_TYPE_TEXT"
        sql &= ",def.[CRUID]" & vbCrLf
        sql &= ",def.[CRDAT]" & vbCrLf
        sql &= ",def.[CHUID]" & vbCrLf
        sql &= ",def.[CHDAT]" & vbCrLf
        sql &= ",asg.ASSIGN_UID" & vbCrLf
        sql &= "from ish_torranor.OT_MT_DEFINITIONS as def" & vbCrLf
        sql &= "inner join ish_torranor.OT_MT_INTERVALLTYPES as itype on def.INTERVALL_TYPE_ID = itype.ID" & vbCrLf
        sql &= "inner join ish_torranor.OT_MT_TYPES as DEFTYPE on def.DEF_TYPE_ID = DEFTYPE.ID" & vbCrLf
        sql &= "left join ish_torranor.OT_MT_ASSIGN as asg on def.DEF_UID = asg.DEF_UID" & vbCrLf
        sql &= "left join ish_torranor.OT_MT_GRUNDLAGEN as gl on def.GRUNDLAGE_ID = gl.ID" & vbCrLf
        ' App-space filtering uses SEC_ASSIGN XID 7 for definitions, XID 5 for type groups and XID
        ' 4 for types. In each branch, a missing security row means the node is visible in every
        ' app space.
        sql &= "left join ish_torranor.SEC_ASSIGN as sec on def.DEF_UID = sec.ID1 and sec.XID = 7" & vbCrLf
        ' Requiring a non-null assign_uid on the left-joined assignment acts like an inner join,
        ' so definitions without any assignment are left out.
        sql &= "where def.IS_GLOBAL <> 0 and (sec.id2=@appid or sec.id2 is null) and asg.assign_uid is not null" & vbCrLf & vbCrLf
        sql &= "union all" & vbCrLf & vbCrLf
        sql &= "--################### TYPE GRUPPEN ########################" & vbCrLf & vbCrLf
        sql &= "select " & vbCrLf
        sql &= "'TG' as IconType," & vbCrLf
        sql &= "tg.GROUP_UID AS [DEF_UID]," & vbCrLf
        sql &= "tg.REF_GROUP_UID AS [PARENT_DEF_UID]," & vbCrLf & vbCrLf
        sql &= "tg.GROUP_UID AS [DEF_UID]," & vbCrLf
        sql &= "tg.REF_GROUP_UID AS [PARENT_DEF_UID]," & vbCrLf
        sql &= "NULL as [IS_GROUP]" & vbCrLf
        sql &= ",NULL as [IS_GLOBAL]" & vbCrLf
        sql &= ",NULL as [DEF_TYPE_ID]" & vbCrLf
        sql &= ",NULL as [DEF_TYPE_NAME]" & vbCrLf
        sql &= ",tg.NAME" & vbCrLf
        sql &= ",tg.[DESCRIPTION]" & vbCrLf
        sql &= ",tg.[COMMENT]" & vbCrLf
        sql &= ",NULL as [NUMBER]" & vbCrLf
        sql &= ",NULL as [GRUNDLAGE_ID]" & vbCrLf
        sql &= ",NULL as [GRUNDLAGE_NAME]" & vbCrLf
        sql &= ",NULL as [CATEGORY]" & vbCrLf
        sql &= ",NULL as [INTERVALL]" & vbCrLf
        sql &= ",NULL as [INTERVALL_TYPE_ID]" & vbCrLf
        sql &= ",NULL as [IntervallName]" & vbCrLf
        sql &= ",NULL as [GUELT_VON]" & vbCrLf
        sql &= ",NULL as [GUELT_BIS]" & vbCrLf
        sql &= ",NULL as [GUELT_BEM]" & vbCrLf
        sql &= ",NULL as [OLD_DEF_ID]" & vbCrLf
        sql &= ",NULL as [OLD_ASG_ID]" & vbCrLf
        sql &= ",NULL as [CHOICE_TYPE]" & vbCrLf
        sql &= ",NULL as [CHOICE_TYPE_DESC]" & vbCrLf
        sql &= ",NULL as [CHOICE_TYPE_TEXT]" & vbCrLf
        sql &= ",NULL as [CRUID]" & vbCrLf
        sql &= ",NULL as [CRDAT]" & vbCrLf
        sql &= ",NULL as [CHUID]" & vbCrLf
        sql &= ",NULL as [CHDAT]" & vbCrLf
        sql &= ",NULL as ASSIGN_UID" & vbCrLf
        sql &= "from ish_torranor.TYPE_GROUPS as tg" & vbCrLf
        sql &= "left join ish_torranor.SEC_ASSIGN as sec on tg.GROUP_UID = sec.ID1 and sec.XID = 5" & vbCrLf
        sql &= "where (sec.id2=@appid or sec.id2 is null)" & vbCrLf & vbCrLf
        sql &= "union all" & vbCrLf & vbCrLf
        sql &= "--################### TYPEN ########################" & vbCrLf & vbCrLf
        sql &= "select " & vbCrLf
        sql &= "'TY' as IconType," & vbCrLf
        sql &= "ty.TYPE_UID AS [DEF_UID]," & vbCrLf
        sql &= "ty.GROUP_UID AS [PARENT_DEF_UID]," & vbCrLf & vbCrLf
        sql &= "ty.TYPE_UID  AS [DEF_UID]," & vbCrLf
        sql &= "ty.GROUP_UID AS [PARENT_DEF_UID]," & vbCrLf
        sql &= "NULL as [IS_GROUP]" & vbCrLf
        sql &= ",NULL as [IS_GLOBAL]" & vbCrLf
        sql &= ",NULL as [DEF_TYPE_ID]" & vbCrLf
        sql &= ",NULL as [DEF_TYPE_NAME]" & vbCrLf
        sql &= ",ty.NAME" & vbCrLf
        sql &= ",ty.[DESCRIPTION]" & vbCrLf
        sql &= ",NULL as [COMMENT]" & vbCrLf
        sql &= ",NULL as [NUMBER]" & vbCrLf
        sql &= ",NULL as [GRUNDLAGE_ID]" & vbCrLf
        sql &= ",NULL as [GRUNDLAGE_NAME]" & vbCrLf
        sql &= ",NULL as [CATEGORY]" & vbCrLf
        sql &= ",NULL as [INTERVALL]" & vbCrLf
        sql &= ",NULL as [INTERVALL_TYPE_ID]" & vbCrLf
        sql &= ",NULL as [IntervallName]" & vbCrLf
        sql &= ",NULL as [GUELT_VON]" & vbCrLf
        sql &= ",NULL as [GUELT_BIS]" & vbCrLf
        sql &= ",NULL as [GUELT_BEM]" & vbCrLf
        sql &= ",NULL as [OLD_DEF_ID]" & vbCrLf
        sql &= ",NULL as [OLD_ASG_ID]" & vbCrLf
        sql &= ",NULL as [CHOICE_TYPE]" & vbCrLf
        sql &= ",NULL as [CHOICE_TYPE_DESC]" & vbCrLf
        sql &= ",NULL as [CHOICE_TYPE_TEXT]" & vbCrLf
        sql &= ",NULL as [CRUID]" & vbCrLf
        sql &= ",NULL as [CRDAT]" & vbCrLf
        sql &= ",NULL as [CHUID]" & vbCrLf
        sql &= ",NULL as [CHDAT]" & vbCrLf
        sql &= ",NULL as ASSIGN_UID" & vbCrLf
        sql &= "from ish_torranor.TYPES as ty" & vbCrLf
        sql &= "left join ish_torranor.SEC_ASSIGN as sec on ty.TYPE_UID = sec.ID1 and sec.XID = 4" & vbCrLf
        sql &= "where (sec.id2=@appid or sec.id2 is null)" & vbCrLf
        ' Group and type rows have NULL in DEF_TYPE_NAME, GRUNDLAGE_NAME and IntervallName. SQL
        ' Server sorts NULL first in ascending order, so these rows come before all definition
        ' rows and are ordered among themselves by name.
        sql &= ") AS xxx order by DEF_TYPE_NAME,GRUNDLAGE_NAME,IntervallName,name"

        ' No PrepareSql call: every table in the statement is written with the schema.
        Return ds.RunQuery(sql, ds.GetNewParameter("@appid", appSpace.Id))
    End Function

    Public Shared Function SelectedUsedMaintainCategories(ByVal ds As ISHDataSource) As DataTable
        ' Distinct categories that are neither NULL nor empty; isnull(...,'') makes both cases
        ' fail the <> '' test.
        Dim sql As String = "select distinct category from ish_torranor.OT_MT_DEFINITIONS where isnull(category,'')<>'' order by CATEGORY"
        Return ds.RunQuery(PrepareSql(sql))
    End Function

    ' -------------------------------------------------------------------------------------------------
    ' SelectMaintainInstance
    ' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' für die entsprechende Instanz die Daten laut Maintain-Liste laden
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="instanceId">Instanz-ID</param>
    ''' <returns>DataRow</returns>
    ''' <remarks></remarks>
    Public Shared Function SelectMaintainInstance(ByVal ds As ISHDataSource, ByVal instanceId As Integer) As DataRow
        ' Two steps: first the instance's ASSIGN_UID, then the full row from MT_INSLIST_ALLSTATES
        ' filtered by instance and assignment. Returns Nothing when either step finds nothing.
        ' CloseMaintainInstance, UpdateMaintainInstanceState and GetWIParamFromInstance read the
        ' INS_, ITYPE_ and DEF_ columns of this row.
        Dim sql As String = "select ASSIGN_UID from ish_torranor.ot_mt_instances where id = @insid"
        Dim assignUId = ds.GetValue(sql, ds.GetNewParameter("@insid", instanceId))
        If assignUId IsNot Nothing Then
            sql = "select * from ish_torranor.MT_INSLIST_ALLSTATES where ins_id = @insid and assign_uid = @assignuid"
            Dim dt = ds.RunQuery(PrepareSql(sql), ds.GetNewParameter("@insid", instanceId), ds.GetNewParameter("@assignuid", assignUId))
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then Return dt.Rows(0)
        End If
        Return Nothing
    End Function

    ' -------------------------------------------------------------------------------------------------
    ' SelectMaintainInstances
    ' -------------------------------------------------------------------------------------------------
    Public Shared Function SelectMaintainInstances(ByVal ds As ISHDataSource, ByVal HID As String,
                                                   ByVal assignUid As Guid, ByVal state As MTStates,
                                                   ByVal includeSubtree As Boolean,
                                                   ByVal ignoreAssignId As Boolean, ByVal selectGrouped As Boolean) As DataTable
        Dim sql As String = "select * from ish_torranor.MT_INSLIST_ALLSTATES" & vbCrLf
        If includeSubtree Then
            ' "-".Length is 1, so this matches the HID itself or any HID that starts with it
            ' followed by a dash. Example: @hid "A-1" matches "A-1" and "A-1-5" but not "A-10".
            sql &= "WHERE (INS_HID=@hid or Left(INS_HID,len(@hid) + " & "-".Length & ")=@hid + '-')" & vbCrLf
        Else
            sql &= "WHERE INS_HID=@hid" & vbCrLf
        End If
        ' Only creator types listed in MTInstanceCreatorTypes.SingleIn are returned; that text is
        ' placed directly into the IN list.
        sql &= " AND INS_CRTYPE IN (" & MTInstanceCreatorTypes.SingleIn & ")"

        If Not ignoreAssignId Then
            sql &= " AND ASSIGN_UID=@assignid" & vbCrLf
        End If
        ' MTStates.Undefined means no state filter. Any other state is written into the SQL as its
        ' integer value.
        If state <> MTStates.Undefined Then
            sql &= " AND INS_STATE=" & CInt(state)
        End If

        ' @assignid is always passed, even when ignoreAssignId left it out of the statement.
        Return ds.RunQuery(PrepareSql(sql), ds.GetNewParameter("@hid", HID), ds.GetNewParameter("@assignid", assignUid))
    End Function

    Public Shared Function HasElementMaintainInstances(ByVal ds As ISHDataSource, ByVal HID As String, ByVal includeSubtree As Boolean) As Boolean

        ' Counts open instances on the element, and on its descendants via the dash prefix when
        ' includeSubtree is set. Interval type Bedarf is left out, so on-demand maintenances never
        ' make an element count as having pending instances.
        Dim sql As String = String.Format("SELECT isnull(count(*), 0)
						FROM @schema.MT_INSLIST
						WHERE (PIDX_HID = @hid {0})
							AND INS_STATE = @state
							AND INTERVALL_TYPE_ID <> @intbedarf",
                                          If(includeSubtree, "Or PIDX_HID Like @hid + '-%'", ""))

        Dim params = {ds.GetNewParameter("@hid", HID),
                      ds.GetNewParameter("@state", MTStates.Opened),
                      ds.GetNewParameter("@intbedarf", MTIntervalTypes.Bedarf)
                     }

        ' True only when the count is above 0.
        Return ds.GetValue(PrepareSql(sql), params) > 0
    End Function

    ''' <summary>
    ''' Enriches an instance table in place. It adds INS_CRTYPETEXT and INS_CRTYPEIDTEXT, and, when
    ''' FIRMA_NAME is a String column, replaces that column's value with company text. The table
    ''' must contain INS_CRTYPE, INS_CRTYPEID and FIRMA_NAME; Columns returns Nothing for an unknown
    ''' name, and the DataType check would then fail. The two dictionaries cache lookups for one
    ''' call only.
    ''' </summary>
    Private Shared Sub SelectMaintainReferenceInfos(ByVal ds As ISHDataSource, ByRef dtInstances As DataTable)
        Dim dicDefWithoutClient As New Dictionary(Of Guid, DataRow),
            dicAssignWithoutClient As New Dictionary(Of Guid, DataRow)

        dtInstances.Columns.Add("INS_CRTYPETEXT", GetType(String))
        dtInstances.Columns.Add("INS_CRTYPEIDTEXT", GetType(String))

        'Bei Grid auch mit FirmenNamen
        Dim fc = CType(Nothing, ISH.BLL.FirmaConverter)
        Dim facc = CType(Nothing, ISH.BLL.FirmaAnsprechpartnerConverter)
        ' Converters are created only when FIRMA_NAME holds strings. Otherwise fc stays Nothing
        ' and the company block below does nothing.
        If dtInstances.Columns("FIRMA_NAME").DataType Is GetType(String) Then
            fc = New ISH.BLL.FirmaConverter(ds)
            facc = New ISH.BLL.FirmaAnsprechpartnerConverter(ds)
        End If
        For Each dr As DataRow In dtInstances.Rows
            ' Creator types "MAN", "GRP" and "REF" get German labels. Other codes leave
            ' INS_CRTYPETEXT as DBNull.
            Select Case dr("INS_CRTYPE").ToString
                Case "MAN"
                    dr("INS_CRTYPETEXT") = "Manuell"
                Case "GRP"
                    dr("INS_CRTYPETEXT") = "Gruppiert"
                Case "REF"
                    dr("INS_CRTYPETEXT") = "Referenz"
                    Dim crTypeId As Guid
                    ' For reference instances, INS_CRTYPEID holds the source ASSIGN_UID as text. A
                    ' value that does not parse as a GUID leaves INS_CRTYPEIDTEXT empty.
                    If Guid.TryParse(dr("INS_CRTYPEID").ToString, crTypeId) Then
                        Dim defWithoutClient As DataRow = Nothing
                        Dim assignWithoutClient As DataRow = Nothing
                        Dim pidx As PIDXEntry
                        Dim path As String

                        ' On a cache miss, the assignment is loaded and cached, and its definition
                        ' too unless another assignment already cached it. The source assignment
                        ' must exist, because its DEF_UID is read without a check.
                        If Not dicAssignWithoutClient.ContainsKey(crTypeId) Then
                            assignWithoutClient = DBLayerWI.SelectMaintainAssign(ds, crTypeId)
                            dicAssignWithoutClient.Add(crTypeId, assignWithoutClient)

                            If Not dicDefWithoutClient.ContainsKey(assignWithoutClient("DEF_UID")) Then
                                defWithoutClient = DBLayerWI.SelectMaintainDefinition(ds, assignWithoutClient("DEF_UID"))
                                dicDefWithoutClient.Add(assignWithoutClient("DEF_UID"), defWithoutClient)
                            End If
                        End If

                        ' After a cache hit, or when only the definition was cached before, one of
                        ' the two locals is still Nothing. Reading both from the dictionaries then
                        ' yields the same assignment/definition pair in every case.
                        If assignWithoutClient Is Nothing OrElse defWithoutClient Is Nothing Then
                            assignWithoutClient = dicAssignWithoutClient(crTypeId)
                            defWithoutClient = dicDefWithoutClient(assignWithoutClient("DEF_UID"))
                        End If
                        ' The label shows the definition name followed by the full path of the
                        ' source assignment's element, joined with " - ", for example "Name (Part1
                        ' - Part2)".
                        pidx = DataElements.SelectElement(ds, assignWithoutClient("PIDX_UID").ToString, "")
                        path = DataElements.SelectFullElementName(ds, pidx.HID.ToString, " - ", 0)
                        dr("INS_CRTYPEIDTEXT") = defWithoutClient("NAME") & " (" & path & ")"
                    End If
            End Select

            'Bei Grid auch mit FirmenNamen
            If fc IsNot Nothing AndAlso Not IsDBNull(dr("FirmenID")) Then
                ' Company text is the converter output, with "(Anspr: …)" appended when
                ' firmaAnsprId is set and "(Post: …)" when firmaPostId is set. The contact
                ' converter formats both.
                Dim firma As Object = fc.Convert(dr("FirmenID"), GetType(String), Nothing, Nothing)
                If Not IsDBNull(dr("firmaAnsprId")) Then
                    firma &= " (Anspr: " & facc.Convert(dr("firmaAnsprId"), GetType(String), Nothing, Nothing) & ")"
                End If
                If Not IsDBNull(dr("firmaPostId")) Then
                    firma &= " (Post: " & facc.Convert(dr("firmaPostId"), GetType(String), Nothing, Nothing) & ")"
                End If
                dr("FIRMA_NAME") = firma
            End If

        Next
    End Sub

    ' -------------------------------------------------------------------------------------------------
    ' ISHLight: WI Suche Konfigurierte
    ' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Für ISHLight
    ''' aktive Wartungen (Instanzen) welche der ApplicationSpace gehören und mit dem Kriterium als String
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="AppSpaces">was Kommagetrennte Instanz-IDs</param>
    ''' <param name="sqlFilter">Enthalt Suchkriterium gemes UserInput um via String zu filtern</param>
    ''' <returns>Intanzen aus Maintain-Liste geladen</returns>
    ''' <remarks></remarks>
    Public Shared Function SelectMaintainSearchProviderList(ByVal ds As ISHDataSource, ByVal AppSpaces As String, Optional sqlFilter As String = "") As DataTable
        ' Search-provider query: open instances (INS_STATE 10) whose root element belongs to one
        ' of the given app spaces through SEC_ASSIGN XID 10. SortDate is the due date converted by
        ' dbo.FromX14Date.
        Dim sql As String = "select ins.*,sec.Id2 as APPSPACE_UID, dbo.FromX14Date(INS_DATEMT) as SortDate,mtOptionalCompleted.[MaxProcessed] as OPTIONAL_COMPLETED_MAX_PROCESSED" & vbCrLf

        ' RootHID is computed per instance by the database function gethidpart and joined to PIDX
        ' to find the root element, which carries the app-space assignment.
        sql &= "from (select *,ISH_torranor.gethidpart(INS_HID,0,1) as RootHID from ISH_torranor.MT_INSLIST) as ins" & vbCrLf
        sql &= "left join ISH_torranor.PIDX as p on ins.RootHID = p.HID" & vbCrLf
        sql &= "left join ISH_torranor.SEC_ASSIGN as sec on p.UID = sec.Id1" & vbCrLf
        sql &= "left join (" & vbCrLf
        ' For each assignment and element, finds the latest processed date among instances with
        ' state 90 of definitions with interval type 7, using DateMaintenance when DateProcessed
        ' is NULL. The same subquery appears in SelectMaintainList__Old and SelectMaintainHistory.
        sql &= vbTab & vbTab & "Select ins.ASSIGN_UID, ins.HID, MAX(isnull(ins.dateprocessed,ins.DateMaintenance)) MaxProcessed" & vbCrLf
        sql &= vbTab & vbTab & "From ISH_TORRANOR.OT_MT_INSTANCES ins" & vbCrLf
        sql &= vbTab & vbTab & "inner Join ISH_TORRANOR.OT_MT_ASSIGN asg on ins.ASSIGN_UID = asg.ASSIGN_UID" & vbCrLf
        sql &= vbTab & vbTab & "inner Join ISH_TORRANOR.OT_MT_DEFINITIONS def on asg.DEF_UID = def.DEF_UID" & vbCrLf
        sql &= vbTab & vbTab & "where ins.State = 90 And def.INTERVALL_TYPE_ID = 7" & vbCrLf
        sql &= vbTab & vbTab & "group by ins.ASSIGN_UID, ins.HID" & vbCrLf
        sql &= ") as mtOptionalCompleted on ins.pidx_hid = mtOptionalCompleted.hid and ins.assign_uid = mtOptionalCompleted.assign_uid"
        sql &= vbCrLf & "where ins.INS_STATE=10 and sec.XID=10" & vbCrLf

        ' AppSpaces is placed into the IN list verbatim, so it must already be a comma-separated
        ' list of quoted GUID literals. sqlFilter is likewise appended as raw SQL after "and".
        sql &= "and sec.Id2 in (" & AppSpaces & ")" & vbCrLf

        If sqlFilter <> "" Then
            sql &= "and " & sqlFilter & vbCrLf
        End If

        Dim dt As DataTable = ds.RunQuery(PrepareSql(sql))

        ' Extended-Columns hinzufügen
        If Not dt Is Nothing Then
            ' Applies the same extended columns and row formatting as SelectMaintainListExtended,
            ' but without its validity, state and interval filters.
            DBLayerWI.SelectMaintainList_AddExtendedColumns(dt)
            For Each dr In dt.Rows
                DBLayerWI.SelectMaintainList_FormatRow(ds, dr)
            Next
        End If

        Return dt
    End Function

    ' -------------------------------------------------------------------------------------------------
    ' SelectMaintainList_Old
    ' -------------------------------------------------------------------------------------------------
    Public Shared Function SelectMaintainList__Old(ByVal ds As ISHDataSource, ByVal TypeUid As Guid, ByVal HID As String, ByVal showDeactivated As Boolean, ByVal includeChilds As Boolean, ByVal showTypeAssigns As Boolean, ByVal showHIDAssigns As Boolean, ByVal includeClosed As Boolean) As DataTable

        ' Single-query form of SelectMaintainList. It joins qualification data, the
        ' optional-completed date and location data directly, instead of loading them in parallel
        ' and merging afterwards.
        Dim sql As String = "select ins.*" & vbCrLf
        sql &= ",com.Kostenstelle as kostenstelle" & vbCrLf
        sql &= ",qual.[NUMBER_EB0] as QUAL_NUMBER_EB0" & vbCrLf
        sql &= ",qual.[NUMBER_EB1] as QUAL_NUMBER_EB1" & vbCrLf
        sql &= ",qual.[NAME] as QUAL_NAME" & vbCrLf
        sql &= ",qual.[DESCRIPTION] as QUAL_DESCRIPTION" & vbCrLf
        sql &= ",qual.[LEGAL_BASE] as QUAL_LEGAL_BASE" & vbCrLf
        sql &= ",qual.[LEGAL_DESCRIPTION] as QUAL_LEGAL_DESCRIPTION" & vbCrLf
        sql &= ",qual.[AUVA_DESCRIPTION] as QUAL_AUVA_DESCRIPTION" & vbCrLf
        sql &= ",qual.[MAIN_QUALIFICATION] as QUAL_MAIN_QUALIFICATION" & vbCrLf
        sql &= ",qual.[ADDITIONAL_QUALIFICATION] as QUAL_ADDITIONAL_QUALIFICATION" & vbCrLf
        sql &= ",qual.[SORT] as QUAL_SORT" & vbCrLf
        sql &= ",mtOptionalCompleted.[MaxProcessed] as OPTIONAL_COMPLETED_MAX_PROCESSED" & vbCrLf
        sql &= "						,lieg.Wirtschaftskoerper + ' (' + lieg.LIEGID + ')' LIEGENSCHAFT" & vbCrLf
        sql &= "						,obj.bez + ' (' + obj.LIEGID + '-' + obj.OBJID + ')' OBJEKT" & vbCrLf

        If includeClosed Then
            sql &= "from ish_torranor.MT_INSLIST_ALLSTATES as ins" & vbCrLf
        Else
            sql &= "from ish_torranor.MT_INSLIST as ins" & vbCrLf
        End If
        sql &= "Left join" & vbCrLf
        sql &= "(" & vbCrLf
        ' For each assignment, the qualification with the lowest SORT wins. min() over SORT + '__'
        ' + ID selects it, and the text after '__' recovers the ID for the join below. Example:
        ' "0020__X" beats "0030__Y", and substring after charindex('__')+2 yields X.
        sql &= vbTab & vbTab & "select ma.LEFT_VALUE as assignuid,min(q.sort + '__' + convert(nvarchar(100),q.id)) as qualid" & vbCrLf
        sql &= vbTab & vbTab & "from ish_torranor.MATRIX_DATA as ma" & vbCrLf
        sql &= vbTab & vbTab & "inner join ish_torranor.OT_WI_QUALIFICATION as q on ma.TOP_VALUE = q.ID" & vbCrLf
        sql &= vbTab & vbTab & "where ma.ASSIGN_TYPE_UID = '1125E78E-051D-4884-879D-1EF3D05E470B' and ma.VALUE='True' " & vbCrLf
        sql &= vbTab & vbTab & "group by ma.LEFT_VALUE" & vbCrLf
        sql &= ") as qualmat on ins.ASSIGN_UID = qualmat.assignuid " & vbCrLf
        sql &= "left join ish_torranor.OT_WI_QUALIFICATION as qual on substring(qualmat.qualid,charindex('__',qualmat.qualid)+2,100) = convert(nvarchar(100),qual.ID)" & vbCrLf
        sql &= "left join ISH_TORRANOR.OT_WI_COMMON com on com.HID=ins.pidx_hid" & vbCrLf
        sql &= "Left join" & vbCrLf
        sql &= "(" & vbCrLf
        sql &= vbTab & vbTab & "Select ins.ASSIGN_UID, ins.HID, MAX(isnull(ins.dateprocessed,ins.DateMaintenance)) MaxProcessed" & vbCrLf
        sql &= vbTab & vbTab & "From ISH_TORRANOR.OT_MT_INSTANCES ins" & vbCrLf
        sql &= vbTab & vbTab & "inner Join ISH_TORRANOR.OT_MT_ASSIGN asg on ins.ASSIGN_UID = asg.ASSIGN_UID" & vbCrLf
        sql &= vbTab & vbTab & "inner Join ISH_TORRANOR.OT_MT_DEFINITIONS def on asg.DEF_UID = def.DEF_UID" & vbCrLf
        sql &= vbTab & vbTab & "where ins.State = 90 And def.INTERVALL_TYPE_ID = 7" & vbCrLf
        sql &= vbTab & vbTab & "group by ins.ASSIGN_UID, ins.HID" & vbCrLf
        sql &= ") as mtOptionalCompleted on ins.pidx_hid = mtOptionalCompleted.hid and ins.assign_uid = mtOptionalCompleted.assign_uid"
        sql &= vbCrLf & "						Left Join ish_torranor.pidx pidx_lieg on pidx_lieg.HID = ish_torranor.gethidpart(ins.PIDX_HID,2,0) " & vbCrLf
        sql &= "						left join t_liegenschaft lieg on lieg.liegid = isnull(left(pidx_lieg.rkv_id,6),ish_torranor.gethidpart(ins.PIDX_HID,1,1))" & vbCrLf
        sql &= "						left join T_OBJEKT obj on obj.objid = isnull(right(pidx_lieg.rkv_id,3),ish_torranor.gethidpart(ins.PIDX_HID,2,1)) and obj.LIEGID = lieg.liegid" & vbCrLf
        If includeChilds Then
            sql &= "WHERE (PIDX_HID like (@hid + '-%' ) or PIDX_HID=@hid ) " & vbCrLf
        Else
            sql &= "WHERE (PIDX_HID=@hid) " & vbCrLf
        End If
        ' Einschränkung auf Typ oder Element
        If includeClosed Then
            sql &= " AND ins.INS_STATE in (90,10)"
        End If
        ' When both flags are set, or neither, no ASSIGN_TYPE restriction is added. When only one
        ' is set, rows are limited to 'TYPE' or to 'HID'.
        If Not (showTypeAssigns And showHIDAssigns) Then
            If showTypeAssigns Then sql &= " AND ASSIGN_TYPE='TYPE' "
            If showHIDAssigns Then sql &= " AND ASSIGN_TYPE='HID' "
        End If
        sql &= "order by ish_torranor.gethidparent(pidx_hid),PIDX_NAME,MTTYPE_TYPENAME,MTGRUNDLAGE_NAME,ITYPE_IntervallName,name"

        ' Runs with a 600 second timeout instead of the data source default, because of the many
        ' joins.
        Dim dt As DataTable = ds.RunQueryTimeOut(PrepareSql(sql), 600, ds.GetNewParameter("@hid", HID))

        ' ausgeblendete Wartungen löschen
        If Not showDeactivated Then
            ' Rows of inactive definitions are marked deleted, then removed by AcceptChanges.
            ' Delete on an unchanged row only marks it, so the For Each can keep enumerating Rows.
            For Each dr As DataRow In dt.Rows
                If dr("DEF_INACTIVE") = 1 Then
                    dr.Delete()
                End If
            Next
            dt.AcceptChanges()
        End If

        'RefInfo-Spalten hinzufügen
        SelectMaintainReferenceInfos(ds, dt)

        Return dt
    End Function
    ' -------------------------------------------------------------------------------------------------
    Public Shared Function SelectMaintainList(ByVal ds As ISHDataSource, ByVal TypeUid As Guid, ByVal HID As String, ByVal showDeactivated As Boolean, ByVal includeChilds As Boolean, ByVal showTypeAssigns As Boolean, ByVal showHIDAssigns As Boolean, ByVal includeClosed As Boolean) As DataTable

        ' Main query: instance rows plus location data. The qualification and optional-completed
        ' columns are NULL placeholders filled later from the two parallel queries, so the result
        ' has the same column set as SelectMaintainList__Old.
        Dim sqlAllData As String = "select ins.*" & vbCrLf
        sqlAllData &= ",CAST(NULL as nvarchar(1)) as QUAL_NUMBER_EB0" & vbCrLf
        sqlAllData &= ",CAST(NULL as nvarchar(1)) as QUAL_NUMBER_EB1" & vbCrLf
        sqlAllData &= ",CAST(NULL as nvarchar(1)) as QUAL_NAME" & vbCrLf
        sqlAllData &= ",CAST(NULL as nvarchar(1)) as QUAL_DESCRIPTION" & vbCrLf
        sqlAllData &= ",CAST(NULL as nvarchar(1)) as QUAL_LEGAL_BASE" & vbCrLf
        sqlAllData &= ",CAST(NULL as nvarchar(1)) as QUAL_LEGAL_DESCRIPTION" & vbCrLf
        sqlAllData &= ",CAST(NULL as nvarchar(1)) as QUAL_AUVA_DESCRIPTION" & vbCrLf
        sqlAllData &= ",CAST(NULL as nvarchar(1)) as QUAL_MAIN_QUALIFICATION" & vbCrLf
        sqlAllData &= ",CAST(NULL as nvarchar(1)) as QUAL_ADDITIONAL_QUALIFICATION" & vbCrLf
        sqlAllData &= ",CAST(NULL as nvarchar(1)) as QUAL_SORT" & vbCrLf
        sqlAllData &= ",CAST(NULL as nvarchar(1)) as OPTIONAL_COMPLETED_MAX_PROCESSED" & vbCrLf
        sqlAllData &= "						,lieg.Wirtschaftskoerper + ' (' + lieg.LIEGID + ')' LIEGENSCHAFT" & vbCrLf
        sqlAllData &= "						,obj.bez + ' (' + obj.LIEGID + '-' + obj.OBJID + ')' OBJEKT" & vbCrLf
        sqlAllData &= ",com.Kostenstelle as kostenstelle" & vbCrLf
        ' includeClosed switches to MT_INSLIST_ALLSTATES and limits states to 10 and 90 further
        ' down. Otherwise MT_INSLIST is read with no state condition here.
        If includeClosed Then
            sqlAllData &= "from ish_torranor.MT_INSLIST_ALLSTATES as ins" & vbCrLf
        Else
            sqlAllData &= "from ish_torranor.MT_INSLIST as ins" & vbCrLf
        End If
        sqlAllData &= "left join ISH_TORRANOR.OT_WI_COMMON com on com.HID=ins.pidx_hid" & vbCrLf
        ' PIDX_PARTS supplies HID_L2 for the location join and HID_PARENT for ORDER BY, in place
        ' of the gethidpart calls of the old version.
        sqlAllData &= "left join ish_torranor.PIDX_PARTS pParts on ins.PIDX_UID = pParts.UID" & vbCrLf
        sqlAllData &= "Left Join ish_torranor.pidx pidx_lieg on pidx_lieg.HID = pParts.HID_L2" & vbCrLf &
        "						left join t_liegenschaft lieg on lieg.liegid = isnull(left(pidx_lieg.rkv_id,6),ish_torranor.gethidpart(ins.PIDX_HID,1,1))" & vbCrLf &
        "						left join T_OBJEKT obj on obj.objid = isnull(right(pidx_lieg.rkv_id,3),ish_torranor.gethidpart(ins.PIDX_HID,2,1)) and obj.LIEGID = lieg.liegid" & vbCrLf

        ' Same HID scope as SelectMaintainList__Old: the exact HID, or any descendant starting
        ' with "hid-".
        If includeChilds Then
            sqlAllData &= "WHERE (PIDX_HID like (@hid + '-%' ) or PIDX_HID=@hid ) " & vbCrLf
        Else
            sqlAllData &= "WHERE (PIDX_HID=@hid) " & vbCrLf
        End If
        ' Einschränkung auf Typ oder Element
        If includeClosed Then
            sqlAllData &= " AND ins.INS_STATE in (90,10)"
        End If
        If Not (showTypeAssigns And showHIDAssigns) Then
            If showTypeAssigns Then sqlAllData &= " AND ASSIGN_TYPE='TYPE' "
            If showHIDAssigns Then sqlAllData &= " AND ASSIGN_TYPE='HID' "
        End If
        sqlAllData &= "order by pParts.HID_PARENT,PIDX_NAME,MTTYPE_TYPENAME,MTGRUNDLAGE_NAME,ITYPE_IntervallName,name"

        ' The parameter array is built once and captured by the task lambda below.
        Dim params = {ds.GetNewParameter("@hid", HID)}
        ' The three queries run concurrently on the thread pool against the same ds. Task.WaitAll
        ' rethrows any failure wrapped in an AggregateException.
        Dim taskAllData = Task.Run(Function() ds.RunQueryTimeOut(PrepareSql(sqlAllData), 600, params))

        'Teildaten asynchron
        Dim sqlParts1 As String = "select " & vbCrLf &
        "convert(uniqueidentifier,qualmat.assignuid) ASSIGN_UID ," & vbCrLf &
        "qual.[NUMBER_EB0] as QUAL_NUMBER_EB0" & vbCrLf &
        ",qual.[NUMBER_EB1] as QUAL_NUMBER_EB1" & vbCrLf &
        ",qual.[NAME] as QUAL_NAME" & vbCrLf &
        ",qual.[DESCRIPTION] as QUAL_DESCRIPTION" & vbCrLf &
        ",qual.[LEGAL_BASE] as QUAL_LEGAL_BASE" & vbCrLf &
        ",qual.[LEGAL_DESCRIPTION] as QUAL_LEGAL_DESCRIPTION" & vbCrLf &
        ",qual.[AUVA_DESCRIPTION] as QUAL_AUVA_DESCRIPTION" & vbCrLf &
        ",qual.[MAIN_QUALIFICATION] as QUAL_MAIN_QUALIFICATION" & vbCrLf &
        ",qual.[ADDITIONAL_QUALIFICATION] as QUAL_ADDITIONAL_QUALIFICATION" & vbCrLf &
        ",qual.[SORT] as QUAL_SORT" & vbCrLf &
        "from" & vbCrLf &
        "(" & vbCrLf &
        vbTab & vbTab & "select ma.LEFT_VALUE as assignuid,min(q.sort + '__' + convert(nvarchar(100),q.id)) as qualid" & vbCrLf &
        vbTab & vbTab & "from ish_torranor.MATRIX_DATA as ma" & vbCrLf &
        vbTab & vbTab & "inner join ish_torranor.OT_WI_QUALIFICATION as q on ma.TOP_VALUE = q.ID" & vbCrLf &
        vbTab & vbTab & "where ma.ASSIGN_TYPE_UID = '1125E78E-051D-4884-879D-1EF3D05E470B' and ma.VALUE='True' " & vbCrLf &
        vbTab & vbTab & "group by ma.LEFT_VALUE" & vbCrLf &
        ") as qualmat" & vbCrLf &
        "left join ish_torranor.OT_WI_QUALIFICATION as qual on substring(qualmat.qualid,charindex('__',qualmat.qualid)+2,100) = convert(nvarchar(100),qual.ID)"
        ' Qualification data for all assignments, independent of HID. The subquery groups by
        ' LEFT_VALUE, giving one row per assignment, which the later ToDictionary relies on
        ' because duplicate keys throw.
        Dim taskParts1 = Task.Run(Function() ds.RunQuery(PrepareSql(sqlParts1)))

        'Teildaten asynchron
        Dim sqlParts2 As String = "Select ins.ASSIGN_UID, p.UID PIDX_UID, MAX(isnull(ins.dateprocessed,ins.DateMaintenance)) OPTIONAL_COMPLETED_MAX_PROCESSED
From ISH_TORRANOR.OT_MT_INSTANCES ins
inner join ish_torranor.pidx p on ins.HID = p.HID
inner Join ISH_TORRANOR.OT_MT_ASSIGN asg on ins.ASSIGN_UID = asg.ASSIGN_UID
inner Join ISH_TORRANOR.OT_MT_DEFINITIONS def on asg.DEF_UID = def.DEF_UID
where ins.State = 90 And def.INTERVALL_TYPE_ID = 7
group by ins.ASSIGN_UID, p.UID"
        ' Latest optional-completed date per assignment and element UID across the whole table.
        ' Grouping by both keeps each pair unique for the nested dictionary built below.
        Dim taskParts2 = Task.Run(Function() ds.RunQuery(PrepareSql(sqlParts2)))

        ' Results are read only after all three tasks have finished; .Result would otherwise block
        ' on each task in turn.
        Task.WaitAll(taskAllData, taskParts1, taskParts2)

        Dim dtAllData = taskAllData.Result
        Dim dtParts1 = taskParts1.Result
        Dim dtParts2 = taskParts2.Result

        ' ausgeblendete Wartungen löschen
        If Not showDeactivated Then
            ' Inactive definitions are removed before merging, so no lookups are spent on rows
            ' that are dropped anyway.
            For Each dr As DataRow In dtAllData.Rows
                If dr("DEF_INACTIVE") = 1 Then
                    dr.Delete()
                End If
            Next
            dtAllData.AcceptChanges()
        End If

        'Teildaten hinzufügen unter berücksichtigung der tree.scope
        Dim rowByAssign As Dictionary(Of Guid, DataRow) = dtParts1.AsEnumerable.ToDictionary(Function(row) row.Field(Of Guid)("ASSIGN_UID"))

        'Die einzigartige key ist pidx und asign weil pidx WID i.d. alle verwendete Typen ist aber gleichlzeitig auch meherer verschiedenen Tree_Scope haben kann
        'aber die Zuweisung ist nicht einzigartig, man kann verschiedenen Scopes überall zuweisen also mehrere Assign_UID pro WID
        Dim rowByPidxAndAssign As Dictionary(Of Guid, Dictionary(Of Guid, String)) = dtParts2.AsEnumerable.GroupBy(Function(row) row.Field(Of Guid)("ASSIGN_UID")) _
            .ToDictionary(Function(g) g.Key, Function(g) g.ToDictionary(Function(row) row.Field(Of Guid)("PIDX_UID"), Function(row) row("OPTIONAL_COMPLETED_MAX_PROCESSED").ToString))

        ' The placeholder columns are retyped to String before values from the other two tables
        ' are copied in. The optional-completed value is stored as the ToString of the date.
        dtAllData.Columns("QUAL_NUMBER_EB0").DataType = GetType(String)
        dtAllData.Columns("QUAL_NUMBER_EB1").DataType = GetType(String)
        dtAllData.Columns("QUAL_NAME").DataType = GetType(String)
        dtAllData.Columns("QUAL_DESCRIPTION").DataType = GetType(String)
        dtAllData.Columns("QUAL_LEGAL_BASE").DataType = GetType(String)
        dtAllData.Columns("QUAL_LEGAL_DESCRIPTION").DataType = GetType(String)
        dtAllData.Columns("QUAL_AUVA_DESCRIPTION").DataType = GetType(String)
        dtAllData.Columns("QUAL_MAIN_QUALIFICATION").DataType = GetType(String)
        dtAllData.Columns("QUAL_ADDITIONAL_QUALIFICATION").DataType = GetType(String)
        dtAllData.Columns("QUAL_SORT").DataType = GetType(String)
        dtAllData.Columns("OPTIONAL_COMPLETED_MAX_PROCESSED").DataType = GetType(String)

        ' Merge step. Qualification columns are matched by ASSIGN_UID alone; the
        ' optional-completed date is matched by ASSIGN_UID and then PIDX_UID, because one
        ' assignment can apply to many elements. Rows without a match keep DBNull.
        For Each dr As DataRow In dtAllData.Rows
            ' Every row needs non-null PIDX_UID and ASSIGN_UID, because both are converted to Guid
            ' directly.
            Dim pidxUid As Guid = dr("PIDX_UID")
            Dim assigUid As Guid = dr("ASSIGN_UID")
            If rowByAssign.ContainsKey(assigUid) Then
                Dim drParts1 As DataRow = rowByAssign(assigUid)
                dr("QUAL_NUMBER_EB0") = drParts1("QUAL_NUMBER_EB0")
                dr("QUAL_NUMBER_EB1") = drParts1("QUAL_NUMBER_EB1")
                dr("QUAL_NAME") = drParts1("QUAL_NAME")
                dr("QUAL_DESCRIPTION") = drParts1("QUAL_DESCRIPTION")
                dr("QUAL_LEGAL_BASE") = drParts1("QUAL_LEGAL_BASE")
                dr("QUAL_LEGAL_DESCRIPTION") = drParts1("QUAL_LEGAL_DESCRIPTION")
                dr("QUAL_AUVA_DESCRIPTION") = drParts1("QUAL_AUVA_DESCRIPTION")
                dr("QUAL_MAIN_QUALIFICATION") = drParts1("QUAL_MAIN_QUALIFICATION")
                dr("QUAL_ADDITIONAL_QUALIFICATION") = drParts1("QUAL_ADDITIONAL_QUALIFICATION")
                dr("QUAL_SORT") = drParts1("QUAL_SORT")
            End If
            If rowByPidxAndAssign.ContainsKey(assigUid) _
            AndAlso rowByPidxAndAssign(assigUid).ContainsKey(pidxUid) Then
                dr("OPTIONAL_COMPLETED_MAX_PROCESSED") = rowByPidxAndAssign(assigUid)(pidxUid)
            End If
        Next

        'RefInfo-Spalten hinzufügen
        SelectMaintainReferenceInfos(ds, dtAllData)

        Return dtAllData
    End Function

    ' -------------------------------------------------------------------------------------------------
    ' SelectMaintainListExtended
    ' -------------------------------------------------------------------------------------------------
    Public Shared Function SelectMaintainListExtended(ByVal ds As ISHDataSource, ByVal TypeUid As Guid, ByVal HID As String,
                                                      ByVal showDeactivated As Boolean, ByVal includeChilds As Boolean,
                                                      ByVal showTypeAssigns As Boolean, ByVal showHIDAssigns As Boolean,
                                                      ByVal filterResponsibles As Boolean,
                                                      ByVal showExpiredDefinitions As Boolean, showIntervallOnlyDaily As Boolean,
                                                      ByVal includeClosed As Boolean, token As CancellationToken, showOnlyStarted As Boolean) As DataTable

        ' Dieselben Views wie für DX_IntervallList verwenden.
        '   Basisversion: MTInstance-DS aus min 1 View + Basis Where + Join
        '   Erweiterung: Command setzt By Searchcondition
        '   Erweiterung: Benutzer und Abgebrochen nachladen
        token.ThrowIfCancellationRequested()
        ' The base list comes from SelectMaintainList. The token is checked between stages and
        ' before every row, so a cancelled request stops with OperationCanceledException and
        ' returns no partial table.
        Dim dt As DataTable = DBLayerWI.SelectMaintainList(ds, TypeUid, HID, showDeactivated, includeChilds, showTypeAssigns, showHIDAssigns, includeClosed)
        token.ThrowIfCancellationRequested()

        ' notwendige Funktionen:
        ' + Responsible Filter
        ' + Gültigkeitszeitraum checken
        ' + Füge Extendedspalten hinzu

        If filterResponsibles Then
            ' Applies the responsibles filter on PIDX_HID; AcceptChanges then commits whatever the
            ' filter changed in the table.
            DataResponsibles.ResponsiblesFilterList(ds, "PIDX_HID", String.Empty, dt)
            dt.AcceptChanges()
        End If
        token.ThrowIfCancellationRequested()

        ' The display columns must exist before SelectMaintainList_FormatRow writes to them.
        SelectMaintainList_AddExtendedColumns(dt)

        For Each dr As DataRow In dt.Rows
            token.ThrowIfCancellationRequested()
            ' Gültigkeitszeitraum checken
            If Not showExpiredDefinitions Then
                ' Missing validity bounds are replaced by values that always pass: Date.MinValue
                ' for the start and one year ahead for the end. Outside the range, only rows
                ' without an instance (INS_ID null) are deleted, so an expired definition that
                ' still has an instance stays visible. Example: GUELT_BIS yesterday and no INS_ID
                ' removes the row; the same row with an INS_ID stays.
                Dim firstValidDate As Date = If(IsDBNull(dr("GUELT_VON")), Date.MinValue, dr("GUELT_VON"))
                Dim lastValidDate As Date = If(IsDBNull(dr("GUELT_BIS")), Date.Now.AddYears(1), dr("GUELT_BIS"))
                If (Now.Date < firstValidDate.Date OrElse Now.Date > lastValidDate.Date) Then
                    If IsDBNull(dr("INS_ID")) Then
                        dr.Delete()
                        Continue For
                    End If
                End If
            End If

            If showOnlyStarted Then
                ' Keeps only rows whose instance is Opened. Rows with no instance at all are
                ' dropped as well.
                If IsDBNull(dr("INS_STATE")) OrElse dr("INS_STATE") <> MTStates.Opened Then
                    dr.Delete()
                    Continue For
                End If
            End If

            If showIntervallOnlyDaily Then
                ' The daily view keeps only the Taeglich, TaeglichWT and Woechentlich interval
                ' types.
                If dr("ITYPE_ID") <> MTIntervalTypes.Taeglich AndAlso
                    dr("ITYPE_ID") <> MTIntervalTypes.TaeglichWT AndAlso
                    dr("ITYPE_ID") <> MTIntervalTypes.Woechentlich Then
                    dr.Delete()
                    Continue For
                End If
            End If

            ' Only rows that survived are formatted; the Continue statements skip deleted ones.
            SelectMaintainList_FormatRow(ds, dr)
        Next
        ' Removes all rows marked deleted above, so the caller gets only the filtered rows.
        dt.AcceptChanges()

        Return dt
    End Function

    ''' <summary>
    ''' Adds the display columns that SelectMaintainList_FormatRow fills. It must run once per table
    ''' before formatting, because adding an existing column name throws. The WPF Color and
    ''' SolidColorBrush columns hold the status color and the choice-type badge for binding.
    ''' </summary>
    Private Shared Sub SelectMaintainList_AddExtendedColumns(dt As DataTable)

        ' Spalten die aus den Daten formatiert werden
        dt.Columns.Add("INS_STATE_EFF", GetType(Integer))
        dt.Columns.Add("INS_STATUSTEXT", GetType(String))
        dt.Columns.Add("INS_STATUSCOLOR", GetType(System.Windows.Media.Color))

        dt.Columns.Add("INS_DATESTARTFORMATTED", GetType(String))
        dt.Columns.Add("INS_DATELASTFORMATTED", GetType(String))
        dt.Columns.Add("INS_DATEMTFORMATTED", GetType(String))
        dt.Columns.Add("INS_DATEREMINDFORMATTED", GetType(String))
        dt.Columns.Add("INS_DATEPROCESSEDFORMATTED", GetType(String))
        dt.Columns.Add("INS_DATEPLASTROCESSEDFORMATTED", GetType(String))
        dt.Columns.Add("INS_DATELASTPROCESSEDFORMATTED_DATE", GetType(String))

        dt.Columns.Add("DEF_ZEIT_FORMATTED", GetType(String))
        dt.Columns.Add("DEF_ENDZEIT_FORMATTED", GetType(String))

        dt.Columns.Add("IsChoiceIconVisible", GetType(Boolean))
        dt.Columns.Add("ChoiceTypeColor", GetType(System.Windows.Media.SolidColorBrush))
        dt.Columns.Add("ChoiceTypeTextShort", GetType(String))

        dt.Columns.Add("MAINTAIN_HISTORY", GetType(DataTable))

        dt.Columns.Add("ASSIGN_TYPETEXT", GetType(String))
        dt.Columns.Add("INS_REMINDPNR_TEXT", GetType(String))

        dt.AcceptChanges()
    End Sub
    Private Shared Sub SelectMaintainList_FormatRow(ByVal ds As ISHDataSource, ByVal dr As DataRow)
        ' A row without instance state has no instance, so its date columns become empty strings.
        ' Otherwise the X14 date strings are converted by FMCommon.FromX14Date and shown as
        ' yyyy.MM.dd. INS_DATESTART, INS_DATEMT and INS_DATEREMIND are converted without a null
        ' check, so every instance row needs them.
        If dr("INS_STATE").ToString <> String.Empty Then
            dr("INS_DATESTARTFORMATTED") = FMCommon.FromX14Date(dr("INS_DATESTART")).ToString("yyyy.MM.dd")
            dr("INS_DATELASTFORMATTED") = If(dr("INS_DATELAST").ToString = String.Empty, "", FMCommon.FromX14Date(dr("INS_DATELAST")).ToString("yyyy.MM.dd"))
            dr("INS_DATEMTFORMATTED") = FMCommon.FromX14Date(dr("INS_DATEMT")).ToString("yyyy.MM.dd")
            dr("INS_DATEREMINDFORMATTED") = FMCommon.FromX14Date(dr("INS_DATEREMIND")).ToString("yyyy.MM.dd")
            If dr("INS_DATEPROCESSED").ToString <> String.Empty Then
                dr("INS_DATEPROCESSEDFORMATTED") = FMCommon.FromX14Date(dr("INS_DATEPROCESSED")).ToString("yyyy.MM.dd")
            End If
        Else
            dr("INS_DATESTARTFORMATTED") = ""
            dr("INS_DATELASTFORMATTED") = ""
            dr("INS_DATEMTFORMATTED") = ""
            dr("INS_DATEREMINDFORMATTED") = ""
            dr("INS_DATEPROCESSEDFORMATTED") = ""
        End If
        ' The age text for the last processing is produced only when the source view has an
        ' INS_DATEPLASTROCESSED column; the column name is used as it stands.
        If dr.Table.Columns.Contains("INS_DATEPLASTROCESSED") Then
            If dr("INS_DATEPLASTROCESSED").ToString <> String.Empty Then
                Dim ldate As Date = FMCommon.FromX14Date(dr("INS_DATEPLASTROCESSED").ToString)
                dr("INS_DATELASTPROCESSEDFORMATTED_DATE") = ldate.ToString("yyyy.MM.dd")
                ldate = New Date(ldate.Year, ldate.Month, ldate.Day, 0, 0, 0)
                ' Both dates are cut to midnight, so the difference is in whole days. Below 1
                ' gives "heute", below 8 days, below 29 weeks (days/7), below 366 months
                ' (days/28), and years (days/365) above that. CInt rounds half to even, so 10 days
                ' give 1 Woche, 11 days give 2, and 60 days give 2 Monate.
                Dim diff As TimeSpan = New Date(Now.Year, Now.Month, Now.Day, 0, 0, 0) - ldate
                Dim ptext As String
                If diff.TotalDays < 1 Then
                    ptext = "heute"
                ElseIf diff.TotalDays < 8 Then
                    ptext = "vor " & CInt(diff.TotalDays) & " Tag(en)"
                ElseIf diff.TotalDays < 29 Then
                    ptext = "vor " & CInt(diff.TotalDays / 7) & " Woche(n)"
                ElseIf diff.TotalDays < 366 Then
                    ptext = "vor " & CInt(diff.TotalDays / 28) & " Monate(n)"
                Else
                    ptext = "vor " & CInt(diff.TotalDays / 365) & " Jahr(e)"
                End If
                dr("INS_DATEPLASTROCESSEDFORMATTED") = ptext
            Else
                ' A row without a processed date is labelled "nie".
                dr("INS_DATEPLASTROCESSEDFORMATTED") = "nie"
            End If
        End If

        ' DEF_ZEIT and DEF_ENDZEIT are converted by X6TimeToDateConverter.ConvertS and shown as
        ' HH:mm; empty values stay "".
        dr("DEF_ZEIT_FORMATTED") = If(dr("DEF_ZEIT").ToString <> String.Empty, X6TimeToDateConverter.ConvertS(dr("DEF_ZEIT")).ToString("HH:mm"), "")
        dr("DEF_ENDZEIT_FORMATTED") = If(dr("DEF_ENDZEIT").ToString <> String.Empty, X6TimeToDateConverter.ConvertS(dr("DEF_ENDZEIT")).ToString("HH:mm"), "")

        ' The effective state is computed first, because both the status text and the status color
        ' are derived from it.
        dr("INS_STATE_EFF") = SelectMaintainList_GetEffectiveState(dr)
        dr("INS_STATUSTEXT") = GetNameForMTState(dr("INS_STATE_EFF"))
        dr("INS_STATUSCOLOR") = GetColorForMTState(dr("INS_STATE_EFF"))

        ' Each known choice type gets a brush and a one-letter badge: DarkGreen "A", Red "V" and
        ' LightBlue "M". Any other value shows the icon with neither color nor letter.
        If Not IsDBNull(dr("CHOICE_TYPE")) Then
            dr("IsChoiceIconVisible") = True
            Select Case dr("CHOICE_TYPE")
                Case ChoiceTypes.Choice
                    dr("ChoiceTypeColor") = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.DarkGreen)
                    dr("ChoiceTypeTextShort") = "A"
                Case ChoiceTypes.Charge
                    dr("ChoiceTypeColor") = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Red)
                    dr("ChoiceTypeTextShort") = "V"
                Case ChoiceTypes.Manual
                    dr("ChoiceTypeColor") = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.LightBlue)
                    dr("ChoiceTypeTextShort") = "M"
            End Select
        Else
            dr("IsChoiceIconVisible") = False
        End If

        ' ASSIGN_TYPE "HID" is labelled as an element assignment and "TYPE" as global; other
        ' values leave the text empty.
        If Not IsDBNull(dr("ASSIGN_TYPE")) Then
            Select Case dr("ASSIGN_TYPE").ToString
                Case "HID" : dr("ASSIGN_TYPETEXT") = "Element"
                Case "TYPE" : dr("ASSIGN_TYPETEXT") = "Global"
            End Select
        End If

        ' Semicolon-separated personnel numbers in INS_REMINDPNR are turned into names by
        ' FMPerson.PNRs2Names for display.
        If Not IsDBNull(dr("INS_REMINDPNR")) AndAlso dr("INS_REMINDPNR") <> String.Empty Then
            dr("INS_REMINDPNR_TEXT") = FMPerson.PNRs2Names(ds, dr("INS_REMINDPNR"), ";")
        End If
    End Sub

    ' -------------------------------------------------------------------------------------------------
    ' SelectMaintainList_GetEffectiveState
    ' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' berechnet den State
    ''' </summary>
    ''' <param name="dr">DataRow</param>
    ''' <returns>MTState(int)</returns>
    ''' <remarks></remarks>
    Private Shared Function SelectMaintainList_GetEffectiveState(ByVal dr As DataRow) As MTStates
        ' Effective state order: a row with no instance is Inactive. A Bedarf definition with an
        ' optional-completed date becomes OptionalCompleted. An Opened instance becomes Queued
        ' once its reminder date is reached, and Exceeded once its due date is reached; Exceeded
        ' is checked last, so it wins when both dates have passed. Example: reminder yesterday and
        ' due tomorrow gives Queued; due yesterday gives Exceeded.
        Dim returnValue As MTStates = If(IsDBNull(dr("INS_STATE")), MTStates.Inactive, dr("INS_STATE"))
        If dr("ITYPE_ID") = MTIntervalTypes.Bedarf Then
            ' The row's table must contain OPTIONAL_COMPLETED_MAX_PROCESSED, which both list
            ' queries and the history query provide.
            If Not IsDBNull(dr("OPTIONAL_COMPLETED_MAX_PROCESSED")) Then
                returnValue = MTStates.OptionalCompleted
            End If
        End If
        If returnValue = MTStates.Opened Then
            If FMCommon.FromX14Date(dr("INS_DATEREMIND")) <= Now Then
                returnValue = MTStates.Queued
            End If
            If FMCommon.FromX14Date(dr("INS_DATEMT")) <= Now Then
                returnValue = MTStates.Exceeded
            End If
        End If

        Return returnValue
    End Function

    ' -------------------------------------------------------------------------------------------------
    ' SelectMaintainHistory
    ' -------------------------------------------------------------------------------------------------
    Public Shared Function SelectMaintainHistory(ByVal ds As ISHDataSource, ByVal HID As String, ByVal assignUid As Guid, ByVal showDeactivated As Boolean) As DataTable
        ' Loads the whole history of the element, with creator and changer names from ixuser.
        ' Filtering by assignment happens afterwards, in memory.
        Dim sql As String = "SELECT inslist.*, CRUser.Name as INS_CRUserName, CHUser.Name as INS_CHUserName" & vbCrLf
        sql &= ",mtOptionalCompleted.[MaxProcessed] as OPTIONAL_COMPLETED_MAX_PROCESSED" & vbCrLf
        sql &= "FROM @schema.mt_inslist_history as inslist" & vbCrLf
        sql &= "LEFT JOIN ixuser as CRUser on inslist.INS_CRUID = CRUser.Id" & vbCrLf
        sql &= "LEFT JOIN ixuser as CHUser on inslist.INS_CHUID = CHUser.Id" & vbCrLf
        sql &= "Left join" & vbCrLf
        sql &= "(" & vbCrLf
        sql &= vbTab & vbTab & "Select ins.ASSIGN_UID, ins.HID, MAX(isnull(ins.dateprocessed,ins.DateMaintenance)) MaxProcessed" & vbCrLf
        sql &= vbTab & vbTab & "From ISH_TORRANOR.OT_MT_INSTANCES ins" & vbCrLf
        sql &= vbTab & vbTab & "inner Join ISH_TORRANOR.OT_MT_ASSIGN asg on ins.ASSIGN_UID = asg.ASSIGN_UID" & vbCrLf
        sql &= vbTab & vbTab & "inner Join ISH_TORRANOR.OT_MT_DEFINITIONS def on asg.DEF_UID = def.DEF_UID" & vbCrLf
        sql &= vbTab & vbTab & "where ins.State = 90 And def.INTERVALL_TYPE_ID = 7" & vbCrLf
        sql &= vbTab & vbTab & "group by ins.ASSIGN_UID, ins.HID" & vbCrLf
        sql &= ") as mtOptionalCompleted on inslist.pidx_hid = mtOptionalCompleted.hid and inslist.assign_uid = mtOptionalCompleted.assign_uid" & vbCrLf
        sql &= "WHERE inslist.PIDX_HID=@hid" & vbCrLf
        sql &= "order by inslist.INS_DATEMT DESC"

        Dim dt As DataTable = ds.RunQuery(PrepareSql(sql), ds.GetNewParameter("@hid", HID))

        For Each dr As DataRow In dt.Rows
            ' Drops rows of other assignments, rows without state, rows still open, and rows of
            ' inactive definitions when showDeactivated is false. What remains is the finished
            ' history of the one assignment on this element.
            If dr("ASSIGN_UID") <> assignUid OrElse
               IsDBNull(dr("INS_STATE")) OrElse
               dr("INS_STATE") = MTStates.Opened OrElse
               (dr("DEF_INACTIVE") <> 0 AndAlso Not showDeactivated) Then
                dr.Delete()
            End If
        Next
        dt.AcceptChanges()

        'RefInfo-Spalten hinzufügen
        SelectMaintainReferenceInfos(ds, dt)

        Return dt
    End Function

    ' -------------------------------------------------------------------------------------------------
    ' SelectMaintainHistoryExtended
    ' -------------------------------------------------------------------------------------------------
    Public Shared Function SelectMaintainHistoryExtended(ByVal ds As ISHDataSource, ByVal HID As String, ByVal assignUid As Guid, ByVal showDeactivated As Boolean) As DataTable
        Dim dt As DataTable
        ' An empty or missing history returns Nothing rather than an empty table, so callers must
        ' check for Nothing before binding.
        dt = SelectMaintainHistory(ds, HID, assignUid, showDeactivated)
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            SelectMaintainList_AddExtendedColumns(dt)
            For Each dr As DataRow In dt.Rows
                SelectMaintainList_FormatRow(ds, dr)
            Next
            dt.AcceptChanges()

            Return dt
        Else
            Return Nothing
        End If
    End Function

    ' -------------------------------------------------------------------------------------------------
    ' InsertMaintainInstance
    ' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' InsertWartungInstanz mit User nach dem übergeben
    ''' </summary>
    ''' <param name="ds">ISHDataSource</param>
    ''' <param name="assignUid">MTAssgnID als Verbindung die Wartungskriterien mit Element</param>
    ''' <param name="HID">Hid vom Element</param>
    ''' <param name="DateLast">Termin bis vorgesehenen Datum, das heiss von an-bis</param>
    ''' <param name="DateMT">Termin wann gemäss Wartungskriterien sollte gewartet werden</param>
    ''' <param name="DateRemind">Erinnerungstermin gemäs einstellunger im Wartungskriterien</param>
    ''' <param name="RemindPNRs">Benutzer welche jeweils wenn faellig eine Erinnerung bekommen für Anstehend</param>
    ''' <param name="RemindMail">Mail des Benutzers für Anstehend</param>
    ''' <param name="Comment">im WartungsKriteriendatei  von User eingegebenes Kommentar</param>
    ''' <param name="TreeScope">Sichtbar ob Kind auch oder nur das element selber</param>
    ''' <param name="CRType">Referenz, Gruppe oder manuell erstellt</param>
    ''' <param name="CRTypeId">Assign-UID wenn gemäss global-Regler zugewisen</param>
    ''' <returns>InstanzID 0 im Fehlerfall</returns>
    ''' <remarks>gemäss Konfiuration und Aktion durch Tabletter erstellt</remarks>
    Public Shared Function InsertMaintainInstance(ByVal ds As ISHDataSource, ByVal assignUid As Guid,
                                                  ByVal HID As String, ByVal DateLast As Date?, ByVal DateMT As Date,
                                                  ByVal DateRemind As Date, ByVal RemindPNRs As String, ByVal RemindMail As String,
                                                  ByVal Comment As String, ByVal TreeScope As Integer,
                                                  ByVal CRType As String, ByVal CRTypeId As String, Optional ByVal UserID As Integer = Nothing) As Integer

        ' The assignment must exist for this HID in MT_LIST_ROOT_DETAIL, because its row is
        ' indexed directly. It supplies the fixed-definition check and the names attached to the
        ' PM event.
        Dim manWartung As DataRow = DBLayerWI.SelectMaintainDefinitionAndAssign(ds, assignUid, HID)

        ' Instances of the fixed evaluation definition are always recorded with creator type
        ' "EVAL", whatever the caller passed. Both the stored CRType and the PM event name follow
        ' this value.
        If manWartung("DEF_UID") = FixedGUIDs.WI_MTDefUID_Wartung_EVAL Then
            CRType = "EVAL"
        End If

        Dim sql As String = "INSERT INTO @schema.OT_MT_INSTANCES (ASSIGN_UID,HID,DateStart,DateLast,DateMaintenance,DateRemind,State,RemindPNR,RemindMail,Comment,TreeScope,CRType,CRTypeId,CRUID,CRDAT,CHUID,CHDAT) VALUES "
        sql &= "(@assignid,@hid,@datestart,@datelast,@datemt,@dateremind,@state,@remindpnr,@remindmail,@comment,@treescope,@crtype,@crtypeid,@cruid,@crdat,@chuid,@chdat)"

        Dim params As New List(Of DbParameter)
        params.Add(ds.GetNewParameter("@assignid", assignUid))
        params.Add(ds.GetNewParameter("@hid", HID))
        ' Dates are stored as 14-digit yyyyMMddHHmmss text, the form FMCommon.FromX14Date reads
        ' back elsewhere in this class. DateStart is set to the current time.
        params.Add(ds.GetNewParameter("@datestart", Now.ToString("yyyyMMddHHmmss")))
        ' A missing DateLast is stored as NULL, which marks an instance with no preceding date.
        params.Add(ds.GetNewParameter("@datelast", If(Not DateLast.HasValue, DBNull.Value, DateLast.Value.ToString("yyyyMMddHHmmss"))))
        params.Add(ds.GetNewParameter("@datemt", DateMT.ToString("yyyyMMddHHmmss")))
        params.Add(ds.GetNewParameter("@dateremind", DateRemind.ToString("yyyyMMddHHmmss")))
        ' A new instance always starts as Opened, whatever state its predecessor had.
        params.Add(ds.GetNewParameter("@state", MTStates.Opened))
        params.Add(ds.GetNewParameter("@remindpnr", RemindPNRs))
        params.Add(ds.GetNewParameter("@remindmail", RemindMail))
        params.Add(ds.GetNewParameter("@comment", IIf(Comment Is Nothing, DBNull.Value, Comment)))
        params.Add(ds.GetNewParameter("@treescope", TreeScope))
        params.Add(ds.GetNewParameter("@crtypeid", CRTypeId))
        params.Add(ds.GetNewParameter("@crtype", CRType))
        ' A UserID of 0, including the omitted default, stands for the current user from UID. Any
        ' other value is stored as given, for both creator and changer.
        If UserID = 0 Then
            'Else Userid 0 from Async Task
            params.Add(ds.GetNewParameter("@cruid", UID))
            params.Add(ds.GetNewParameter("@chuid", UID))
        Else
            params.Add(ds.GetNewParameter("@cruid", UserID))
            params.Add(ds.GetNewParameter("@chuid", UserID))
        End If
        params.Add(ds.GetNewParameter("@crdat", Now))
        params.Add(ds.GetNewParameter("@chdat", Now))

        ds.ExcecuteNonQuery(PrepareSql(sql), params.ToArray)

        'das muss man so machen, weil die FM-Version von @@IDENTITY nicht zuverlässig funktioniert..
        Dim newId As Integer = ds.GetValue(PrepareSql("SELECT MAX(ID) FROM @schema.OT_MT_INSTANCES WHERE ASSIGN_UID=@assignid AND HID=@hid"),
                                           ds.GetNewParameter("@assignid", assignUid), ds.GetNewParameter("@hid", HID))

        ' The event payload describes the new instance with definition and element names.
        ' TreeScope is passed as -1 and IsGrouped as False, not the stored TreeScope.
        Dim wiMT As New ISH.BLL.WIMaintain(newId, assignUid, False, HID, -1, Date.Now, DateLast, DateMT,
                                           DateRemind, MTStates.Opened, RemindPNRs, RemindMail, Comment)
        Dim pidx As PIDXEntry = DataElements.SelectElement(ds, New HID(HID), "")
        Dim pidxName As String = DataElements.SelectFullElementName(ds, pidx.HID.ToString, " - ", 0)
        wiMT.ElementName = pidx.Name
        wiMT.FullElementName = pidxName
        wiMT.DefinitionName = manWartung("NAME")
        wiMT.DefinitionTypeName = manWartung("MTTYPE_TYPENAME")
        wiMT.Intervall = manWartung("INTERVALL")
        wiMT.IntervallName = manWartung("ITYPE_INTERVALLNAME")
        wiMT.IntervallTyp = manWartung("ITYPE_ID")

        ' The event name is "Maintain_" plus the creator type, for example "Maintain_REF" for an
        ' instance created by a reference filter. The instance ID links the event to the row.
        If UserID = 0 Then
            ISH.PM.Runtime.ClientInterface.PMClient.CreateEvent(ds, PMRange, "Maintain_" & CRType, newId, wiMT, UID)
        Else
            ISH.PM.Runtime.ClientInterface.PMClient.CreateEvent(ds, PMRange, "Maintain_" & CRType, newId, wiMT, UserID)
        End If

        Return newId
    End Function

    ' -------------------------------------------------------------------------------------------------
    ' UpdateMaintainInstanceComment
    ' -------------------------------------------------------------------------------------------------
    Public Shared Sub UpdateMaintainInstanceComment(ByVal ds As ISHDataSource, ByVal mtInstanceId As String, ByVal Comment As String)
        ' Changes only the comment, stamping the current user from UID and the database time.
        ' mtInstanceId arrives as a String and is passed as the parameter value.
        Dim sql As String = "UPDATE @schema.OT_MT_INSTANCES SET Comment=@comment,CHUID=@chuid,CHDAT=GetDate() WHERE ID=@id"
        Dim params As New List(Of DbParameter)
        params.Add(ds.GetNewParameter("@id", mtInstanceId))
        params.Add(ds.GetNewParameter("@comment", Comment))
        params.Add(ds.GetNewParameter("@chuid", UID))
        ds.ExcecuteNonQuery(PrepareSql(sql), params.ToArray)


    End Sub

    ' -------------------------------------------------------------------------------------------------
    ' UpdateMaintainInstanceDateRemind
    ' -------------------------------------------------------------------------------------------------
    Public Shared Sub UpdateMaintainInstanceDateRemind(ByVal ds As ISHDataSource, ByVal mtInstanceId As String, ByVal remindDt As Date, ByVal userId As Integer)
        ' Moves the reminder date, stored in the same 14-digit form. A userId of 0 stands for the
        ' current user.
        Dim sql As String = "UPDATE @schema.OT_MT_INSTANCES SET DateRemind=@daterm,CHUID=@chuid,CHDAT=GetDate() WHERE ID=@id"
        Dim params As New List(Of DbParameter)
        params.Add(ds.GetNewParameter("@id", mtInstanceId))
        params.Add(ds.GetNewParameter("@daterm", remindDt.ToString("yyyyMMddHHmmss")))
        params.Add(ds.GetNewParameter("@chuid", If(userId = 0, UID, userId)))
        ds.ExcecuteNonQuery(PrepareSql(sql), params.ToArray)

        Dim oldEvent As DataRow = DBLayerWI.SelectMaintainInstance(ds, mtInstanceId)
        ' The instance is read back after the update, so the event payload carries the new
        ' reminder date. CreateEventAbortExsisting replaces the PM event the instance already has.
        Dim wi As WIMaintain = DBLayerWI.GetWIParamFromInstance(ds, mtInstanceId)

        'PMEvent
        If userId = 0 Then
            ISH.PM.Runtime.ClientInterface.PMClient.CreateEventAbortExsisting(ds, PMRange, "Maintain_" & wi.CRType, wi.ID, wi, UID)
        Else
            ISH.PM.Runtime.ClientInterface.PMClient.CreateEventAbortExsisting(ds, PMRange, "Maintain_" & wi.CRType, wi.ID, wi, userId)
        End If
    End Sub

    ' -------------------------------------------------------------------------------------------------
    ' CloseMaintainInstance
    ' -------------------------------------------------------------------------------------------------
    Public Shared Function CloseMaintainInstance(ByVal ds As ISHDataSource, ByVal instanceId As Integer, ByVal continueMaintain As Boolean, ByVal dateProcessed As Date?) As Integer
        ' Short form: closes as complete, processes references, computes the next due date from
        ' the interval, and acts as the current user.
        Return CloseMaintainInstance(ds, instanceId, continueMaintain, False, dateProcessed, Nothing, 0)
    End Function

    '-------------------------------------------------------------------------------------
    'CloseMaintainInstance
    '-------------------------------------------------------------------------------------
    Public Shared Function CloseMaintainInstance(ByVal ds As ISHDataSource, ByVal instanceId As Integer, ByVal continueMaintain As Boolean, ByVal ignoreReferences As Boolean, ByVal dateProcessed As Date?, ByVal dateNextMT As Date?, ByVal UserID As Integer) As Integer
        ' Same as the full form with isIncomplete False, so the instance is closed as done.
        Return CloseMaintainInstance(ds, instanceId, continueMaintain, ignoreReferences, dateProcessed, dateNextMT, UserID, False)
    End Function

    ' -------------------------------------------------------------------------------------------------
    ' CloseMaintainInstance
    ' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Instanz abschliessen, und je nach Einstellung neu erstellen
    ''' </summary>
    ''' <param name="ds">ISHDataSource</param>
    ''' <param name="instanceId">InstanzID</param>
    ''' <param name="continueMaintain">Soll nach abschluss automatisch neu erstellt werden</param>
    ''' <param name="ignoreReferences">Sollen Folgemaintains auf Refval auch erstellt werden</param>
    ''' <param name="dateProcessed">das eingetragenes datum von durchgeführt det werden</param>
    ''' <param name="dateNextMT">Soll eigenes nächstentermin angegeben werden, default = nach Kriterien errechnen</param>
    ''' <param name="UserID">UserID</param>
    ''' <returns>Instanzid des neu generierten Wartung oder wenn nicht mehr generiert wird dann 0</returns>
    ''' <remarks></remarks>
    Public Shared Function CloseMaintainInstance(ByVal ds As ISHDataSource, ByVal instanceId As Integer,
                                                 ByVal continueMaintain As Boolean, ByVal ignoreReferences As Boolean, ByVal dateProcessed As Date?,
                                                 ByVal dateNextMT As Date?, ByVal UserID As Integer, ByVal isIncomplete As Boolean) As Integer

        ' Flow: load the instance and set it to Closed, or to Incomplete. On a complete close,
        ' create and immediately close a reference instance on each element matched by the
        ' assignment's reference filters. Then, if requested, open the follow-up instance. An
        ' unknown instanceId throws. An instance already Canceled or Closed is left unchanged, and
        ' the function returns the default 0.
        Dim ins As DataRow = DBLayerWI.SelectMaintainInstance(ds, instanceId)
        If Not ins Is Nothing Then
            If ins("INS_STATE") <> MTStates.Canceled AndAlso
                ins("INS_STATE") <> MTStates.Closed Then

                If isIncomplete Then
                    UpdateMaintainInstanceState(ds, instanceId, MTStates.Incomplete, dateProcessed, UserID)
                Else
                    UpdateMaintainInstanceState(ds, instanceId, MTStates.Closed, dateProcessed, UserID)

                    ' Referenzen auch bearbeiten
                    If ignoreReferences = False Then

                        ' Reference instances copy the dates, reminder, mail and comment of the
                        ' closed instance. They get creator type "REF" and a CRTypeId equal to the
                        ' closed instance's ASSIGN_UID, which SelectMaintainReferenceInfos and
                        ' DeleteMaintainInstances use to find them again.
                        If DBLayerWI.HasMaintainRefFilters(ds, ins("ASSIGN_UID")) Then
                            Dim refInstances As DataTable = DBLayerWI.SelectMaintainRefFilterResult(ds, ins("ASSIGN_UID"), ins("INS_HID"))
                            For Each ref As DataRow In refInstances.Rows
                                Dim dateMT As Date = ISH.BLL.FMCommon.FromX14Date(ins("INS_DATEMT"))
                                Dim dateRemind As Date = ISH.BLL.FMCommon.FromX14Date(ins("INS_DATEREMIND"))
                                Dim dateLast As Date = ISH.BLL.FMCommon.FromX14Date(ins("INS_DATELAST"))
                                Dim newInsId As Integer = DBLayerWI.InsertMaintainInstance(ds, ref("MT_ASSIGNID"), ref("HID"), dateLast, dateMT, dateRemind,
                                                                                           ins("INS_REMINDPNR").ToString, ins("INS_REMINDMAIL").ToString, ins("INS_COMMENT").ToString, 0,
                                                                                           "REF", ins("ASSIGN_UID").ToString, UserID)
                                ' The nested close passes ignoreReferences True and
                                ' continueMaintain False. A reference instance therefore neither
                                ' cascades to further references nor schedules a follow-up.
                                DBLayerWI.CloseMaintainInstance(ds, newInsId, False, True, dateProcessed, Nothing, UserID)
                            Next
                        End If
                    End If
                End If

                ' -1 means no follow-up was created: continueMaintain is false, no next date could
                ' be computed, or the definition is not valid on the new due date.
                Dim returnValue As Integer = -1
                If continueMaintain Then
                    ' ins was read before the state update above, so this compares the state the
                    ' instance had on entry.
                    If ins("INS_STATE") <> MTStates.Incomplete Then

                        ' damit man sieht ob ein Abschlusstermin eingetragen wurde
                        Dim dateMT As Date = ISH.BLL.FMCommon.FromX14Date(ins("INS_DATEMT"))
                        Dim dateRemind As Date = ISH.BLL.FMCommon.FromX14Date(ins("INS_DATEREMIND"))
                        ' The gap between reminder and due date carries over to the next instance.
                        ' Example: a reminder 14 days before the old due date leads to a reminder
                        ' 14 days before the new one.
                        Dim diffDate As TimeSpan = dateMT - dateRemind

                        ' An explicit dateNextMT wins. Otherwise CalculateNextDate steps on from
                        ' the old due date, not from dateProcessed. Interval types without a
                        ' follow-up yield Nothing, and the method returns -1 at once.
                        Dim nextMTDate As Date? = If(dateNextMT.HasValue, dateNextMT, DBLayerWI.CalculateNextDate(ds, ins("INTERVALL"), ins("ITYPE_ID"), dateMT, ins("DEF_ZEIT").ToString, ins("DEF_ENDZEIT").ToString))
                        If Not nextMTDate.HasValue Then Return returnValue
                        Dim newMTDate As Date = nextMTDate.Value
                        Dim newDateRemind As Date = newMTDate - diffDate
                        ' For the month-end and quarter-end types, the reminder moves to day 1 of
                        ' the new due month, keeping the time of day. Example: a new due date on
                        ' the last day of a month gets its reminder on the first day of that
                        ' month.
                        If ins("ITYPE_ID") = MTIntervalTypes.MonatlichAnfangEnde OrElse
                                ins("ITYPE_ID") = MTIntervalTypes.QuartalAnfangEnde Then
                            newDateRemind = New Date(newMTDate.Year, newMTDate.Month, 1, newMTDate.Hour, newMTDate.Minute, newMTDate.Second)
                        End If

                        ' A follow-up is created only when the definition's validity range
                        ' contains the new due date. The old due date becomes the follow-up's
                        ' DateLast.
                        If DBLayerWI.IsMaintainGueltig(ds, ins("DEF_UID"), newMTDate) Then
                            returnValue = DBLayerWI.InsertMaintainInstance(ds, ins("ASSIGN_UID"), ins("PIDX_HID").ToString, dateMT, newMTDate, newDateRemind,
                                                                           ins("INS_REMINDPNR").ToString, ins("INS_REMINDMAIL").ToString, ins("COMMENT").ToString, ins("INS_TREESCOPE"),
                                                                           ins("INS_CRTYPE"), ins("INS_CRTYPEID").ToString, UserID)
                        End If
                    End If


                End If
                Return returnValue
            End If
        Else
            Throw New Exception("Instanz wurde nicht gefunden.")
        End If
    End Function

    ' -------------------------------------------------------------------------------------------------
    ' AbortMaintainInstance
    ' -------------------------------------------------------------------------------------------------
    Public Shared Sub AbortMaintainInstance(ByVal ds As ISHDataSource, ByVal instanceId As Integer)
        ' Cancels the instance as the current user, with no processed date. No follow-up and no
        ' reference instances are created.
        UpdateMaintainInstanceState(ds, instanceId, MTStates.Canceled, Nothing, 0)
    End Sub

    ' -------------------------------------------------------------------------------------------------
    ' UpdateMaintainInstanceState
    ' -------------------------------------------------------------------------------------------------
    Private Shared Sub UpdateMaintainInstanceState(ByVal ds As ISHDataSource, ByVal mtInstanceId As String, ByVal state As MTStates, ByVal dateProcessed As Date?, Optional ByVal UserID As Integer = Nothing)
        ' State, processed date and changer are written together. A missing dateProcessed sets the
        ' column to NULL.
        Dim sql As String = "UPDATE @schema.OT_MT_INSTANCES SET State=@state,dateProcessed=@dateProcessed,CHUID=@chuid,CHDAT=GetDate() WHERE ID=@id"
        Dim params As New List(Of DbParameter)
        params.Add(ds.GetNewParameter("@id", mtInstanceId))
        params.Add(ds.GetNewParameter("@state", state))
        params.Add(ds.GetNewParameter("@dateProcessed", If(dateProcessed.HasValue, dateProcessed.Value.ToString("yyyyMMddHHmmss"), DBNull.Value)))

        If UserID = 0 Then
            params.Add(ds.GetNewParameter("@chuid", UID))
        Else
            params.Add(ds.GetNewParameter("@chuid", UserID))
        End If
        ds.ExcecuteNonQuery(PrepareSql(sql), params.ToArray)

        'PMEvent
        Select Case state
            ' Only Canceled and Closed touch PM events: the instance's running event is aborted
            ' and a new one carrying the new state is created. Incomplete and all other states
            ' update the row only.
            Case MTStates.Canceled, MTStates.Closed
                Dim insStrDa As DataRow = DBLayerWI.SelectMaintainInstance(ds, mtInstanceId)
                ISH.PM.Runtime.ClientInterface.PMClient.AbortEvent(ds, PMRange, "Maintain_" & insStrDa("INS_CRTYPE"), mtInstanceId)

                ' The row is read again after the update, so the payload reflects the stored
                ' dates. TreeScope -1 and IsGrouped False match InsertMaintainInstance.
                Dim wiMT As New ISH.BLL.WIMaintain(mtInstanceId, insStrDa("ASSIGN_UID"), False, insStrDa("PIDX_HID").ToString, -1,
                                   insStrDa("INS_DATESTART").ToString, insStrDa("INS_DATELAST").ToString, insStrDa("INS_DATEMT").ToString,
                                   insStrDa("INS_DATEREMIND").ToString, state,
                                   insStrDa("INS_RemindPNR").ToString, insStrDa("INS_RemindMail").ToString, insStrDa("INS_Comment").ToString)
                Dim pidx As PIDXEntry = DataElements.SelectElement(ds, New HID(insStrDa("PIDX_HID").ToString), "")
                Dim dtParam As DataRow = DBLayerWI.SelectMaintainDefinitionAndAssign(ds, insStrDa("ASSIGN_UID"), insStrDa("PIDX_HID").ToString)
                Dim pidxName As String = DataElements.SelectFullElementName(ds, pidx.HID.ToString, " - ", 0)
                wiMT.ElementName = pidx.Name
                wiMT.FullElementName = pidxName
                wiMT.DefinitionName = dtParam("NAME")
                wiMT.DefinitionTypeName = dtParam("MTTYPE_TYPENAME")
                wiMT.Intervall = dtParam("INTERVALL")
                wiMT.IntervallName = dtParam("ITYPE_INTERVALLNAME")
                wiMT.IntervallTyp = dtParam("ITYPE_ID")
                If UserID = 0 Then
                    ISH.PM.Runtime.ClientInterface.PMClient.CreateEvent(ds, PMRange, "Maintain_" & insStrDa("INS_CRType").ToString, mtInstanceId, wiMT, UID)
                Else
                    ISH.PM.Runtime.ClientInterface.PMClient.CreateEvent(ds, PMRange, "Maintain_" & insStrDa("INS_CRType").ToString, mtInstanceId, wiMT, UserID)
                End If

        End Select
    End Sub

    ' -------------------------------------------------------------------------------------------------
    ' DeactivateMaintainInstances
    ' -------------------------------------------------------------------------------------------------
    Public Shared Sub DeleteMaintainInstances(ByVal ds As ISHDataSource, ByVal hid As String, ByVal assignUid As Guid)
        ' Zuerst zugehörige Referenzen aufräumen
        Dim sql As String = " delete from @schema.OT_MT_INSTANCES where CRTypeId = @mtassignid and CRType = 'REF' and left(HID, len(@hid) + 1) = @hid + '-'"
        ' References go first: deletes REF instances created from this assignment on any
        ' descendant of the HID, matched by the prefix hid plus a dash. The second statement then
        ' deletes the assignment's own instances on exactly this HID.
        ds.ExcecuteNonQuery(PrepareSql(sql), ds.GetNewParameter("@hid", hid), ds.GetNewParameter("@mtassignid", assignUid))

        sql = "DELETE FROM @schema.OT_MT_INSTANCES WHERE HID=@hid AND ASSIGN_UID=@mtassignid"
        ds.ExcecuteNonQuery(PrepareSql(sql), ds.GetNewParameter("@hid", hid), ds.GetNewParameter("@mtassignid", assignUid))
    End Sub

    ' -------------------------------------------------------------------------------------------------
    ' SelectAllMTInstancesByInsID
    ' -------------------------------------------------------------------------------------------------
    Public Shared Function SelectAllMTInstancesByInsID(ByVal ds As ISHDataSource, ByVal ID As Integer) As DataTable
        ' The self-join returns every instance that shares HID and ASSIGN_UID with the given one,
        ' including the given instance. An unknown ID gives an empty table.
        Dim sql As String = "SELECT ins2.*" & vbCrLf
        sql &= "FROM @schema.OT_MT_INSTANCES as ins1" & vbCrLf
        sql &= "inner join @schema.OT_MT_INSTANCES as ins2 on ins1.hid=ins2.HID and ins1.ASSIGN_UID=ins2.ASSIGN_UID" & vbCrLf
        sql &= "where ins1.ID = @id" & vbCrLf & vbCrLf
        Return ds.RunQuery(PrepareSql(sql), ds.GetNewParameter("@id", ID))
    End Function

    ' -------------------------------------------------------------------------------------------------
    ' InsertMaintainInstanceForUserConfirm_IT
    ' -------------------------------------------------------------------------------------------------
    Public Shared Sub InsertMaintainInstanceForUserConfirm_IT(ByVal ds As ISHDataSource, ByVal entry As PIDXEntry)
        ' Reads the element's Anwender_PNR, the person who should confirm the device. It is empty
        ' when the element type has no such column.
        Dim dr As DataRow = DataElements.SelectFullElement(ds, entry)

        Dim Anwender_PNR As String
        If dr.Table.Columns.Contains("Anwender_PNR") Then
            Anwender_PNR = dr("Anwender_PNR").ToString
        Else
            Anwender_PNR = String.Empty
        End If

        ' For a view entry, the original HID is used so the instance belongs to the underlying
        ' element.
        Dim useHID As HID = entry.HID
        If TypeOf entry Is PIDXViewEntry Then
            useHID = CType(entry, PIDXViewEntry).OriginalHID
        End If

        ' Only the first row of the fixed device-confirmation definition is handled; both branches
        ' leave the loop after it.
        Dim dt As DataTable = SelectMaintainList(ds, entry.TypeId, useHID, False, False, False, False, False)
        For Each drCheck As DataRow In dt.Rows
            If drCheck("DEF_UID") = FixedGUIDs.ITDoc_Geraetebestaetigung_DEF_UID Then
                If Not IsDBNull(drCheck("INS_ID")) Then
                    ' If an open instance already reminds the same person, nothing changes. The
                    ' comparison ignores case and trailing semicolons, so "P1;" equals "p1".
                    ' Otherwise the old instance is cancelled and a new one reminding Anwender_PNR
                    ' is created, with all three dates set to now and creator type "MAN".
                    If drCheck("INS_REMINDPNR").ToString.TrimEnd(";"c).ToLower = Anwender_PNR.TrimEnd(";"c).ToLower Then
                        Exit For
                    End If
                    AbortMaintainInstance(ds, drCheck("INS_ID"))
                    InsertMaintainInstance(ds, drCheck("ASSIGN_UID"), useHID, Date.Now, Date.Now, Date.Now, Anwender_PNR, "", "", 0, "MAN", 0)
                Else
                    InsertMaintainInstance(ds, drCheck("ASSIGN_UID"), useHID, Date.Now, Date.Now, Date.Now, Anwender_PNR, "", "", 0, "MAN", 0)
                End If
                Exit For
            End If
        Next
    End Sub

    Public Shared Function InsertAssign(ByVal ds As ISHDataSource, ByVal defUid As Guid, ByVal typeGuid As Nullable(Of Guid), ByVal pidxUid As Nullable(Of Guid), ByVal userId As Integer) As Guid
        ' The assignment key is generated here and returned. Passing typeGuid makes a type-level
        ' assignment and passing pidxUid an element-level one; a missing value is stored as NULL.
        Dim assignUid As Guid = Guid.NewGuid
        Dim manager As New InsertUpateManager(ds, "ISH_TORRANOR.OT_MT_ASSIGN")
        manager.AddDataParameter("ASSIGN_UID", assignUid)
        manager.AddDataParameter("DEF_UID", defUid)
        manager.AddDataParameter("TYPE_UID", If(typeGuid.HasValue, typeGuid, DBNull.Value))
        manager.AddDataParameter("PIDX_UID", If(pidxUid.HasValue, pidxUid, DBNull.Value))
        manager.AddDataParameter("CRUID", userId)
        manager.AddDataParameter("CRDAT", Date.Now)
        manager.AddDataParameter("CHUID", userId)
        manager.AddDataParameter("CHDAT", Date.Now)
        manager.PerformInsert()
        Return assignUid
    End Function
    Public Shared Function UpdateAssign(ByVal ds As ISHDataSource, ByVal assignUid As Guid, ByVal typeGuid As Nullable(Of Guid), ByVal pidxUid As Nullable(Of Guid)) As Guid
        ' Rewrites only the type and element target of an existing assignment. Its definition and
        ' audit columns keep their values.
        Dim manager As New InsertUpateManager(ds, "ISH_TORRANOR.OT_MT_ASSIGN")

        manager.AddDataParameter("TYPE_UID", If(typeGuid.HasValue, typeGuid, DBNull.Value))
        manager.AddDataParameter("PIDX_UID", If(pidxUid.HasValue, pidxUid, DBNull.Value))

        manager.AddWhereParameter("ASSIGN_UID", assignUid)

        manager.PerformUpdate()
    End Function
    Public Shared Sub DeleteAssign(ByVal ds As ISHDataSource, ByVal assignUid As Guid)
        ' Deletes the assignment row only, by ASSIGN_UID; the schema is written out, so no
        ' PrepareSql is needed.
        ds.ExcecuteNonQuery("DELETE FROM ISH_TORRANOR.OT_MT_ASSIGN WHERE ASSIGN_UID=@assignuid", ds.GetNewParameter("@assignuid", assignUid))
    End Sub
    ' ######################################################################################################
    ' ### Puzzlebausteine
    ' ######################################################################################################

    ' ######################################################################################################
    ' ### FilterGenerator
    ' ######################################################################################################

    Public Shared Function SelectMaintainReferenceFilter(ByVal ds As ISHDataSource, ByVal mtAssignUid As Guid) As DataTable
        ' Lists the reference filters of an assignment with readable names for their values.
        ' OperatorName is 'Oder' for OR and 'Und' for anything else. The GUID is embedded into the
        ' SQL as text.
        Dim sql As String = "SELECT REF.*,ITYP.IntervallName,MTTYP.TypeName,DTYP.Name as ElementTypeName," & vbCrLf
        sql &= "CASE WHEN [OPERATOR]='OR' THEN 'Oder' ELSE 'Und' END AS OperatorName, MTDEF.Name as MTDefName" & vbCrLf
        sql &= "FROM @schema.OT_MT_REF_FILTER AS REF " & vbCrLf
        sql &= "LEFT JOIN @schema.OT_MT_INTERVALLTYPES AS ITYP ON REF.INTERVALLTYPE_FILTER = ITYP.ID" & vbCrLf
        sql &= "LEFT JOIN @schema.OT_MT_TYPES AS MTTYP ON REF.MTTYPE_FILTER = MTTYP.ID" & vbCrLf
        sql &= "LEFT JOIN @schema.TYPES AS DTYP ON REF.ELEMENTTYPE_FILTER = DTYP.TYPE_UID" & vbCrLf
        sql &= "LEFT JOIN @schema.OT_MT_DEFINITIONS as MTDEF ON REF.MTDEF_FILTER = MTDEF.DEF_UID" & vbCrLf
        sql &= "WHERE REF.MT_ASSIGN_UID='" & mtAssignUid.ToString & "'" & vbCrLf
        ' SORT order is also the order in which SelectMaintainRefFilterResult chains the filters.
        sql &= "ORDER BY REF.SORT"
        sql = PrepareSql(sql)

        Return ds.RunQuery(sql)
    End Function

    ''' <summary>
    ''' Each Insert…Filter method adds one filter row with a kind letter ('I' interval, 'M'
    ''' maintenance type, 'E' element type, 'H' HID, 'D' definition). The row stores the operator
    ''' joining it to the previous filter, and the next SORT value from GetNextRefFilterSort.
    ''' </summary>
    Public Shared Sub InsertMaintainReferenceFilterIntervall(ByVal ds As ISHDataSource, ByVal mtAssignUid As Guid, ByVal [operator] As String, ByVal intervall As Integer, ByVal intervallType As Integer)
        Dim sql As String = "INSERT INTO @schema.OT_MT_REF_FILTER (FILTER_TYPE,MT_ASSIGN_UID,OPERATOR,SORT,INTERVALL_FILTER,INTERVALLTYPE_FILTER) VALUES "
        sql &= "('I',@assignid,@op,@sort,@intervall,@intervalltype)"
        sql = PrepareSql(sql)
        Dim sort As String = GetNextRefFilterSort(ds, mtAssignUid)
        ' VB array bounds are upper indices, so params(4) holds the five parameters below.
        Dim params(4) As DbParameter
        params(0) = ds.GetNewParameter("@assignid", mtAssignUid)
        params(1) = ds.GetNewParameter("@op", [operator])
        params(2) = ds.GetNewParameter("@sort", sort)
        params(3) = ds.GetNewParameter("@intervall", intervall)
        params(4) = ds.GetNewParameter("@intervalltype", intervallType)
        ds.ExcecuteNonQuery(sql, params)
    End Sub

    Public Shared Sub InsertMaintainReferenceFilterMTType(ByVal ds As ISHDataSource, ByVal mtAssignUid As Guid, ByVal [operator] As String, ByVal mtType As Integer)
        Dim sql As String = "INSERT INTO @schema.OT_MT_REF_FILTER (FILTER_TYPE,MT_ASSIGN_UID,OPERATOR,SORT,MTTYPE_FILTER) VALUES "
        sql &= "('M',@assignid,@op,@sort,@mttype)"
        sql = PrepareSql(sql)
        Dim sort As String = GetNextRefFilterSort(ds, mtAssignUid)
        ' params(3) holds four parameters, because the upper bound is 3.
        Dim params(3) As DbParameter
        params(0) = ds.GetNewParameter("@assignid", mtAssignUid)
        params(1) = ds.GetNewParameter("@op", [operator])
        params(2) = ds.GetNewParameter("@sort", sort)
        params(3) = ds.GetNewParameter("@mttype", mtType)
        ds.ExcecuteNonQuery(sql, params)
    End Sub

    Public Shared Sub InsertMaintainReferenceFilterElementType(ByVal ds As ISHDataSource, ByVal mtAssignUid As Guid, ByVal [operator] As String, ByVal elementType As Guid)
        Dim sql As String = "INSERT INTO @schema.OT_MT_REF_FILTER (FILTER_TYPE,MT_ASSIGN_UID,OPERATOR,SORT,ELEMENTTYPE_FILTER) VALUES "
        sql &= "('E',@assignid,@op,@sort,@type)"
        sql = PrepareSql(sql)
        Dim sort As String = GetNextRefFilterSort(ds, mtAssignUid)
        Dim params(3) As DbParameter
        params(0) = ds.GetNewParameter("@assignid", mtAssignUid)
        params(1) = ds.GetNewParameter("@op", [operator])
        params(2) = ds.GetNewParameter("@sort", sort)
        params(3) = ds.GetNewParameter("@type", elementType)
        ds.ExcecuteNonQuery(sql, params)
    End Sub

    ''' <summary>
    ''' Besides the HID, the HID filter stores a scope value; SelectMaintainRefFilterResult matches
    ''' only on the HID prefix.
    ''' </summary>
    Public Shared Sub InsertMaintainReferenceFilterHID(ByVal ds As ISHDataSource, ByVal mtAssignUid As Guid, ByVal [operator] As String, ByVal hid As String, ByVal scope As Integer)
        Dim sql As String = "INSERT INTO @schema.OT_MT_REF_FILTER (FILTER_TYPE,MT_ASSIGN_UID,OPERATOR,SORT,HID_FILTER,HIDSCOPE_FILTER) VALUES "
        sql &= "('H',@assignid,@op,@sort,@hid,@scope)"
        sql = PrepareSql(sql)
        Dim sort As String = GetNextRefFilterSort(ds, mtAssignUid)
        Dim params(4) As DbParameter
        params(0) = ds.GetNewParameter("@assignid", mtAssignUid)
        params(1) = ds.GetNewParameter("@op", [operator])
        params(2) = ds.GetNewParameter("@sort", sort)
        params(3) = ds.GetNewParameter("@hid", hid)
        params(4) = ds.GetNewParameter("@scope", scope)
        ds.ExcecuteNonQuery(sql, params)
    End Sub

    Public Shared Sub InsertMaintainReferenceFilterMTDef(ByVal ds As ISHDataSource, ByVal mtAssignUid As Guid, ByVal [operator] As String, ByVal MTDefId As Guid)
        Dim sql As String = "INSERT INTO @schema.OT_MT_REF_FILTER (FILTER_TYPE,MT_ASSIGN_UID,OPERATOR,SORT,MTDEF_FILTER) VALUES "
        sql &= "('D',@assignid,@op,@sort,@def)"
        sql = PrepareSql(sql)
        Dim sort As String = GetNextRefFilterSort(ds, mtAssignUid)
        Dim params As New List(Of DbParameter)
        params.Add(ds.GetNewParameter("@assignid", mtAssignUid))
        params.Add(ds.GetNewParameter("@op", [operator]))
        params.Add(ds.GetNewParameter("@sort", sort))
        params.Add(ds.GetNewParameter("@def", MTDefId))
        ds.ExcecuteNonQuery(sql, params.ToArray)
    End Sub

    ''' <summary>
    ''' The next SORT value is the current maximum plus 10, padded to four digits; an assignment
    ''' without filters starts at "0010". + binds tighter than &amp;, so the addition happens before
    ''' the padding. Example: maximum "0030" gives Val 30, plus 10 is 40, "0000" &amp; 40 is
    ''' "000040", and Right keeps "0040".
    ''' </summary>
    Private Shared Function GetNextRefFilterSort(ByVal ds As ISHDataSource, ByVal mtAssignUid As Guid) As String
        Dim oldMax As Object = ds.GetValue(PrepareSql("SELECT MAX(SORT) FROM @schema.OT_MT_REF_FILTER WHERE MT_ASSIGN_UID='" & mtAssignUid.ToString & "'"))
        If Not oldMax Is Nothing AndAlso IsNumeric(oldMax) Then
            Return Right("0000" & Val(oldMax) + 10, 4)
        Else
            Return "0010"
        End If
    End Function

    ''' <summary>
    ''' DeleteMaintainReferenceFilter
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="refFilterId"></param>
    ''' <remarks></remarks>
    Public Shared Sub DeleteMaintainReferenceFilter(ByVal ds As ISHDataSource, ByVal refFilterId As Integer)
        ' Deletes a single filter by its integer ID, concatenated into the statement.
        ds.ExcecuteNonQuery(PrepareSql("DELETE FROM @schema.OT_MT_REF_FILTER WHERE ID=" & refFilterId))
    End Sub

    ''' <summary>
    ''' DeleteMaintainReferenceFilterAll
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="mtAssignUid"></param>
    ''' <remarks></remarks>
    Public Shared Sub DeleteMaintainReferenceFilterAll(ByVal ds As ISHDataSource, ByVal mtAssignUid As Guid)
        ' Deletes every filter of the assignment, leaving HasMaintainRefFilters false for it.
        ds.ExcecuteNonQuery(PrepareSql("DELETE FROM @schema.OT_MT_REF_FILTER WHERE MT_ASSIGN_UID='" & mtAssignUid.ToString & "'"))
    End Sub

    ''' <summary>
    ''' DeleteMaintainReferenceFilterHID
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="mtAssignUid"></param>
    ''' <param name="hid"></param>
    ''' <remarks></remarks>
    Public Shared Sub DeleteMaintainReferenceFilterHID(ByVal ds As ISHDataSource, ByVal mtAssignUid As Guid, ByVal hid As String)
        ' Deletes only HID filters whose HID text matches exactly.
        Dim sql As String = "DELETE FROM @schema.OT_MT_REF_FILTER WHERE FILTER_TYPE='H' AND MT_ASSIGN_UID=@assignid AND HID_FILTER=@hid"
        sql = PrepareSql(sql)
        Dim params(1) As DbParameter
        params(0) = ds.GetNewParameter("@assignid", mtAssignUid)
        params(1) = ds.GetNewParameter("@hid", hid)
        ds.ExcecuteNonQuery(sql, params)
    End Sub

    ''' <summary>
    ''' HasMaintainRefFilters
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="mtAssignUid"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function HasMaintainRefFilters(ByVal ds As ISHDataSource, ByVal mtAssignUid As Guid) As Boolean
        Dim val As Object = 0
        ' True when at least one filter row exists. CloseMaintainInstance uses this to decide
        ' whether to build reference instances.
        val = ds.GetValue(PrepareSql("SELECT Count(ID) FROM @schema.OT_MT_REF_FILTER WHERE MT_ASSIGN_UID='" & mtAssignUid.ToString & "'"))
        Return Not val Is Nothing AndAlso val > 0
    End Function

    ' -------------------------------------------------------------------------------------------------
    ' SelectMaintainRefFilterResult
    ' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Wenn die View nicht ausreichen kann man meherere Tabellen so verbinden die erforderliche Daten heraufzufinden
    ''' </summary>
    ''' <param name="ds">ISHDataSource</param>
    ''' <param name="mtAssignUid">Assign-UID</param>
    ''' <param name="hidAssign">HID von MaintainAssign</param>
    ''' <returns>DataTable mit relevanten Daten</returns>
    ''' <remarks>Views wuerden sie aehnlich machen aber nicht die gleichen Ergebnisse haben</remarks>
    Public Shared Function SelectMaintainRefFilterResult(ByVal ds As ISHDataSource, ByVal mtAssignUid As Guid, ByVal hidAssign As String) As DataTable
        Dim sql As String
        ' Turns the assignment's filter rows into a WHERE clause over all elements and their
        ' assignments. 'H' filters form one group and all other kinds another. Within a group the
        ' stored operators chain conditions in SORT order, and the two groups are joined with AND.
        ' No filter rows gives an empty table.
        Dim dt As DataTable = SelectMaintainReferenceFilter(ds, mtAssignUid)
        Dim sqlFilterD As String = ""
        Dim sqlFilterI As String = ""
        Dim sqlFilterH As String = ""
        If dt.Rows.Count > 0 Then
            For Each dr As DataRow In dt.Rows
                Select Case dr("FILTER_TYPE")
                    Case "I"
                        ' Each fragment starts with a space and the operator, for example " OR
                        ' (DEF.INTERVALL_TYPE_ID=3) ". Substring(4) later removes " OR " or " AND"
                        ' from the first fragment of a group, so the first filter's operator has
                        ' no effect.
                        sqlFilterI &= " " & dr("OPERATOR") & " (DEF.INTERVALL_TYPE_ID=" & dr("INTERVALLTYPE_FILTER") & ") " & vbCrLf
                    Case "M"
                        sqlFilterI &= " " & dr("OPERATOR") & " (DEF.DEF_TYPE_ID=" & dr("MTTYPE_FILTER") & ")" & vbCrLf
                    Case "E"
                        sqlFilterI &= " " & dr("OPERATOR") & " (PIDX.TYPE_UID='" & dr("ELEMENTTYPE_FILTER").ToString & "')" & vbCrLf
                    Case "H"
                        ' An HID filter matches elements whose HID begins with the filter text.
                        ' Quotes in the text are doubled before it is embedded.
                        sqlFilterH &= " " & dr("OPERATOR") & " (LEFT(PIDX.HID," & dr("HID_FILTER").ToString.Length & ")='" & dr("HID_FILTER").ToString.Replace("'", "''") & "')" & vbCrLf
                    Case "D"
                        sqlFilterI &= " " & dr("OPERATOR") & " (DEF.DEF_UID='" & dr("MTDEF_FILTER").ToString & "')" & vbCrLf
                End Select
            Next
            ' Each element is paired with the assignments of its type and its own element
            ' assignments. MT_ASSIGNID takes the type assignment and falls back to the element
            ' one. Elements with neither drop out at the inner join on DEF.
            sql = "SELECT PIDX.HID,PIDX.NAME AS PIDX_NAME,CASE WHEN ASGT.ASSIGN_UID IS NULL THEN ASGH.ASSIGN_UID ELSE ASGT.ASSIGN_UID END AS MT_ASSIGNID," & vbCrLf
            sql &= "DEF.NAME AS DEF_NAME,ITYP.INTERVALLNAME,DEF.INTERVALL AS INTERVALL," & vbCrLf
            sql &= "ISH_TORRANOR.GetHIDPart(pidx.hid, pidx.intend, 1) As HIDPART," & vbCrLf
            sql &= "MTYP.TypeName As TYPE_NAME," & vbCrLf
            sql &= "grund.Name As GrundName" & vbCrLf
            sql &= "FROM ISH_TORRANOR.PIDX As PIDX" & vbCrLf
            sql &= "LEFT JOIN ISH_TORRANOR.OT_MT_ASSIGN As ASGT On PIDX.TYPE_UID = ASGT.TYPE_UID" & vbCrLf
            sql &= "LEFT JOIN ISH_TORRANOR.OT_MT_ASSIGN As ASGH On PIDX.UID = ASGH.PIDX_UID" & vbCrLf
            sql &= "INNER JOIN ISH_TORRANOR.OT_MT_DEFINITIONS As DEF On Case When ASGT.DEF_UID Is NULL Then ASGH.DEF_UID Else ASGT.DEF_UID End = DEF.DEF_UID" & vbCrLf
            sql &= "INNER JOIN ISH_TORRANOR.OT_MT_INTERVALLTYPES As ITYP On DEF.INTERVALL_TYPE_ID = ITYP.ID" & vbCrLf
            sql &= "Left Join ish_torranor.OT_MT_GRUNDLAGEN As grund On def.GRUNDLAGE_ID=grund.ID" & vbCrLf
            sql &= "INNER JOIN ISH_TORRANOR.OT_MT_TYPES As MTYP On DEF.DEF_TYPE_ID = MTYP.ID" & vbCrLf
            ' With a hidAssign, only descendants of that element are searched: their HID must
            ' start with hidAssign followed by a dash.
            If hidAssign <> String.Empty Then
                sql &= "WHERE (Left(PIDX.HID, " & hidAssign.Length + 1 & ")=@hidassign + '-') AND "
            Else
                sql &= "WHERE "
            End If
            If sqlFilterH <> String.Empty Then
                sql &= "(" & sqlFilterH.Substring(4) & " ) AND "
            End If
            If sqlFilterI <> String.Empty Then
                sql &= "(" & sqlFilterI.Substring(4) & " )"
            End If
            ' TrimEnd removes trailing characters from the set A, N, D and space, which strips the
            ' dangling " AND " left when the non-HID group is empty. Example: "…='X') AND "
            ' becomes "…='X')".
            sql = sql.TrimEnd("AND ".ToCharArray)
            Return ds.RunQuery(sql, ds.GetNewParameter("@hidassign", hidAssign))
        Else
            Return New DataTable
        End If
    End Function

    ' -------------------------------------------------------------------------------------------------
    ' Erweiterte Zuweisung
    ' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Eine erweiterte Zuweisung gemäss AsinUid, Key und HID auslesen
    ''' </summary>
    ''' <param name="ds">ISHDataSource</param>
    ''' <param name="assignUid">Assign-UID</param>
    ''' <param name="HID">HID</param>
    ''' <param name="KEY">eine bestimmte Key</param>
    ''' <returns>Value als Object</returns>
    ''' <remarks>Es kann ein Feld von anderen Wartungsdefinitionen ausgelesen werden als das was gerade wartet</remarks>
    Public Shared Function SelectErweiterteZuweisung(ByVal ds As ISHDataSource, ByVal assignUid As Guid, ByVal HID As String, ByVal KEY As String) As Object
        ' Reads one extended value for an assignment on an element, keyed by KEY. The HID is first
        ' resolved to the element's PIDX GUID, and the value comes back as whatever GetValue
        ' returns.
        Dim pidx As PIDXEntry = DataElements.SelectElement(ds, New HID(HID), "")
        Dim sql As String = "SELECT VALUE FROM @schema.OT_MT_ASSIGN_ELEMENTDATA WHERE ASSIGN_UID=@ass and PIDX_UID=@pidxuid and [KEY]=@key"
        Dim params As New List(Of DbParameter)
        params.Add(ds.GetNewParameter("@ass", assignUid))
        params.Add(ds.GetNewParameter("@pidxuid", New Guid(pidx.GUID)))
        params.Add(ds.GetNewParameter("@key", KEY))
        Return ds.GetValue(PrepareSql(sql), params.ToArray)
    End Function

    ' -------------------------------------------------------------------------------------------------
    ' SelectErweiterteZuweisungen
    ' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' alle erweiterte Zuerwisungen auslesen
    ''' </summary>
    ''' <param name="ds">ISHDataSource</param>
    ''' <param name="assignUid">Assign-UID</param>
    ''' <param name="HID">HID</param>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public Shared Function SelectErweiterteZuweisungen(ByVal ds As ISHDataSource, ByVal assignUid As Guid, ByVal HID As String) As DataTable
        Dim pidx As PIDXEntry = DataElements.SelectElement(ds, New HID(HID), "")
        ' Resolves the HID to the element's GUID and delegates to the assignment/UID overload.
        Return SelectErweiterteZuweisungen(ds, assignUid, New Guid(pidx.GUID))
    End Function

    ' -------------------------------------------------------------------------------------------------
    ' SelectErweiterteZuweisungen
    ' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' alle erweiterte Zuerwisungen auslesen
    ''' </summary>
    ''' <param name="ds">ISHDataSource</param>
    ''' <param name="assignUid">Assign-UID</param>
    ''' <param name="uid">PIDX-UID</param>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public Shared Function SelectErweiterteZuweisungen(ByVal ds As ISHDataSource, ByVal assignUid As Guid, ByVal uid As Guid) As DataTable
        ' Returns every key/value row stored for this assignment on this element.
        Dim sql As String = "SELECT * FROM @schema.OT_MT_ASSIGN_ELEMENTDATA WHERE ASSIGN_UID=@ass and PIDX_UID=@pidxuid"
        Dim params As New List(Of DbParameter)
        params.Add(ds.GetNewParameter("@ass", assignUid))
        params.Add(ds.GetNewParameter("@pidxuid", uid))
        Return ds.RunQuery(PrepareSql(sql), params.ToArray)
    End Function

    ' -------------------------------------------------------------------------------------------------
    ' SelectErweiterteZuweisungen
    ' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' alle erweiterte Zuerwisungen auslesen
    ''' </summary>
    ''' <param name="ds">ISHDataSource</param>
    ''' <param name="HID">HID</param>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public Shared Function SelectErweiterteZuweisungen(ByVal ds As ISHDataSource, ByVal HID As String) As DataTable
        Dim pidx As PIDXEntry = DataElements.SelectElement(ds, New HID(HID), "")
        ' Resolves the HID to the element's GUID and delegates to the element-only overload.
        Return SelectErweiterteZuweisungen(ds, New Guid(pidx.GUID))
    End Function

    ' -------------------------------------------------------------------------------------------------
    ' SelectErweiterteZuweisungen
    ' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' alle erweiterte Zuerwisungen auslesen
    ''' </summary>
    ''' <param name="ds">ISHDataSource</param>
    ''' <param name="uid">PIDX-UID</param>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public Shared Function SelectErweiterteZuweisungen(ByVal ds As ISHDataSource, ByVal uid As Guid) As DataTable
        ' Returns every extended value of the element, across all of its assignments.
        Dim sql As String = "SELECT * FROM @schema.OT_MT_ASSIGN_ELEMENTDATA WHERE PIDX_UID=@pidxuid"
        Dim params As New List(Of DbParameter)
        params.Add(ds.GetNewParameter("@pidxuid", uid))
        Return ds.RunQuery(PrepareSql(sql), params.ToArray)
    End Function

    ' -------------------------------------------------------------------------------------------------
    Public Shared Sub SetErweiterteZuweisung(ByVal ds As ISHDataSource, ByVal assignUid As Guid, ByVal HID As String, ByVal KEY As String, ByVal VALUE As String)
        ' An empty VALUE deletes the key; in VB a Nothing string also equals String.Empty, so it
        ' deletes too. Otherwise the row is updated when an ID for the key exists and inserted
        ' when not, so each assignment/element/key holds at most one value.
        Dim pidx As PIDXEntry = DataElements.SelectElement(ds, New HID(HID), "")
        If VALUE <> String.Empty Then
            Dim sql As String = "SELECT ID FROM @schema.OT_MT_ASSIGN_ELEMENTDATA WHERE ASSIGN_UID=@ass and PIDX_UID=@pidxuid and [KEY]=@key"
            Dim params As New List(Of DbParameter)
            params.Add(ds.GetNewParameter("@ass", assignUid))
            params.Add(ds.GetNewParameter("@pidxuid", New Guid(pidx.GUID)))
            params.Add(ds.GetNewParameter("@key", KEY))
            Dim exists As Object = ds.GetValue(PrepareSql(sql), params.ToArray)
            If exists IsNot Nothing AndAlso Not IsDBNull(exists) Then
                sql = "UPDATE @schema.OT_MT_ASSIGN_ELEMENTDATA SET VALUE=@val WHERE ASSIGN_UID=@ass and PIDX_UID=@pidxuid and [KEY]=@key"
            Else
                sql = "INSERT INTO @schema.OT_MT_ASSIGN_ELEMENTDATA (ASSIGN_UID,PIDX_UID,[KEY],VALUE) VALUES (@ass,@pidxuid,@key,@val)"
            End If
            ' A new parameter list is built, with @val added for whichever statement was chosen.
            params = New List(Of DbParameter)
            params.Add(ds.GetNewParameter("@ass", assignUid))
            params.Add(ds.GetNewParameter("@pidxuid", New Guid(pidx.GUID)))
            params.Add(ds.GetNewParameter("@key", KEY))
            params.Add(ds.GetNewParameter("@val", VALUE))
            ds.ExcecuteNonQuery(PrepareSql(sql), params.ToArray)
        Else
            Dim sql As String = "DELETE FROM @schema.OT_MT_ASSIGN_ELEMENTDATA WHERE ASSIGN_UID=@ass and PIDX_UID=@pidxuid and [KEY]=@key"
            Dim params As New List(Of DbParameter)
            params.Add(ds.GetNewParameter("@ass", assignUid))
            params.Add(ds.GetNewParameter("@pidxuid", New Guid(pidx.GUID)))
            params.Add(ds.GetNewParameter("@key", KEY))
            ds.ExcecuteNonQuery(PrepareSql(sql), params.ToArray)
        End If
    End Sub

    ' -------------------------------------------------------------------------------------------------
    Public Shared Function SelectDistinctValuesFromDefinitions(ByVal ds As ISHDataSource, ByVal Column As String) As List(Of String)
        ' Column is placed into the SQL text by string replacement after PrepareSql, so it must be
        ' a valid column name of OT_MT_DEFINITIONS. NULL values are excluded, and the list is
        ' sorted in .NET string order.
        Dim sql As String = "SELECT distinct @Column as Value FROM @schema.OT_MT_DEFINITIONS WHERE @Column is not NULL"
        Dim dt As DataTable = ds.RunQuery(PrepareSql(sql).Replace("@Column", Column))
        Dim lst As New List(Of String)
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            For Each dr As DataRow In dt.Rows
                lst.Add(dr("Value"))
            Next
        End If
        lst.Sort()
        Return lst
    End Function

    ' -------------------------------------------------------------------------------------------------
    Public Shared Function GetWIParamFromInstance(ByVal ds As ISHDataSource, ByVal id As Integer) As WIMaintain
        ' Builds the PM payload from the instance row and the definition/assignment row. The
        ' instance must exist, because its row is indexed without a check. TreeScope and IsGrouped
        ' are fixed, as in InsertMaintainInstance.
        Dim dr As DataRow = DBLayerWI.SelectMaintainInstance(ds, id)
        Dim wi As New WIMaintain
        wi.ID = dr("INS_ID")
        wi.AssignUid = dr("ASSIGN_UID")
        wi.IsGrouped = False
        wi.HID = dr("PIDX_HID")
        wi.TreeScope = "-1"
        wi.DateStart = dr("INS_DATESTART")
        wi.DateLast = dr("INS_DATELAST").ToString
        wi.DateMaintain = dr("INS_DATEMT")
        wi.DateRemind = dr("INS_DATEREMIND")
        wi.State = dr("INS_STATE")
        wi.RemindPNR = dr("INS_REMINDPNR").ToString
        wi.RemindMail = dr("INS_REMINDMAIL").ToString
        wi.Comment = dr("INS_COMMENT").ToString
        wi.CRType = dr("INS_CRTYPE").ToString
        wi.CRTypeId = dr("INS_CRTYPEID")

        Dim pidx As PIDXEntry = DataElements.SelectElement(ds, New HID(wi.HID), "")
        Dim drDef As DataRow = DBLayerWI.SelectMaintainDefinitionAndAssign(ds, wi.AssignUid, wi.HID)
        Dim pidxName As String = DataElements.SelectFullElementName(ds, pidx.HID.ToString, " - ", 0)
        wi.ElementName = pidx.Name
        wi.FullElementName = pidxName
        wi.DefinitionName = drDef("NAME")
        wi.DefinitionTypeName = drDef("MTTYPE_TYPENAME")
        wi.Intervall = drDef("INTERVALL")
        wi.IntervallName = drDef("ITYPE_INTERVALLNAME")
        wi.IntervallTyp = drDef("ITYPE_ID")

        Return wi
    End Function

    Public Shared Function GetTelefonnummerValue(ByVal ds As ISHDataSource, ByVal pers As String) As String
        ' Returns the mobile number of the person whose IDENT matches; a NULL mobile value comes
        ' back as ''.
        Dim sql As String = "SELECT ISNULL(miterw.Handy, '') FROM T_FMS_PERSON pers 
                                        INNER JOIN T_telvz_vwMitarbeiterErw miterw ON pers.PNR = miterw.ID
                                        WHERE pers.IDENT = @person"
        Dim param(0) As DbParameter
        param(0) = ds.GetNewParameter("@person", pers)
        Return ds.GetValue(sql, param)
    End Function

    ' ######################################################################################################
    ' ### WI Qualifications
    ' ######################################################################################################

    Public Shared Function SelectAllQualifications(ByVal ds As ISHDataSource) As DataTable
        ' All qualifications, ordered by their SORT text.
        Dim sql As String = "SELECT * FROM @schema.OT_WI_QUALIFICATION" & vbCrLf
        sql &= "ORDER BY SORT"
        Return ds.RunQuery(PrepareSql(sql))
    End Function

    Public Shared Function SelectAssignedQualifications(ByVal ds As ISHDataSource, ByVal mtAssignUid As Guid) As DataTable
        ' Qualifications linked to the assignment through MATRIX_DATA rows of the fixed
        ' assign-type GUID whose VALUE is 'True'. LEFT_VALUE holds the assignment and TOP_VALUE
        ' the qualification; results are ordered by SORT.
        Dim sql As String = "select q.* from ish_torranor.MATRIX_DATA as ma" & vbCrLf
        sql &= "inner join ish_torranor.OT_WI_QUALIFICATION as q on ma.TOP_VALUE = q.ID" & vbCrLf
        sql &= "where ma.ASSIGN_TYPE_UID = '1125E78E-051D-4884-879D-1EF3D05E470B' and ma.VALUE='True' " & vbCrLf
        sql &= "and ma.LEFT_VALUE = @mtAssignuid" & vbCrLf
        sql &= "order by q.SORT" & vbCrLf

        Return ds.RunQuery(PrepareSql(sql), ds.GetNewParameter("@mtAssignUid", mtAssignUid))
    End Function

    Public Shared Sub DeleteQualification(ByVal ds As ISHDataSource, ByVal id As Guid)
        ' Deletes the qualification by its GUID.
        Dim sql As String = "DELETE FROM @schema.OT_WI_QUALIFICATION WHERE ID=@id"
        ds.ExcecuteNonQuery(PrepareSql(sql), ds.GetNewParameter("@id", id))
    End Sub

    Public Shared Sub UpdateQualification(ByVal ds As ISHDataSource, ByVal dr As DataRow)
        Dim manager As New ISH.BLL.InsertUpateManager(ds, "ish_torranor.OT_WI_QUALIFICATION")
        ' DBNull fields are written as empty strings, so this method never writes NULL into these
        ' columns.
        manager.AddDataParameter("NUMBER_EB0", If(IsDBNull(dr("NUMBER_EB0")), "", dr("NUMBER_EB0")))
        manager.AddDataParameter("NUMBER_EB1", If(IsDBNull(dr("NUMBER_EB1")), "", dr("NUMBER_EB1")))
        manager.AddDataParameter("NAME", If(IsDBNull(dr("NAME")), "", dr("NAME")))
        manager.AddDataParameter("DESCRIPTION", If(IsDBNull(dr("DESCRIPTION")), "", dr("DESCRIPTION")))
        manager.AddDataParameter("LEGAL_BASE", If(IsDBNull(dr("LEGAL_BASE")), "", dr("LEGAL_BASE")))
        manager.AddDataParameter("LEGAL_DESCRIPTION", If(IsDBNull(dr("LEGAL_DESCRIPTION")), "", dr("LEGAL_DESCRIPTION")))
        manager.AddDataParameter("AUVA_DESCRIPTION", If(IsDBNull(dr("AUVA_DESCRIPTION")), "", dr("AUVA_DESCRIPTION")))
        manager.AddDataParameter("MAIN_QUALIFICATION", If(IsDBNull(dr("MAIN_QUALIFICATION")), "", dr("MAIN_QUALIFICATION")))
        manager.AddDataParameter("ADDITIONAL_QUALIFICATION", If(IsDBNull(dr("ADDITIONAL_QUALIFICATION")), "", dr("ADDITIONAL_QUALIFICATION")))
        manager.AddDataParameter("SORT", If(IsDBNull(dr("SORT")), "", dr("SORT")))

        manager.AddWhereParameter("ID", dr("ID"))
        manager.PerformUpdate()
    End Sub

    ''' <summary>
    ''' Despite sharing its name with the definition insert, this overload and the next one write a
    ''' row into OT_WI_QUALIFICATION from the row's qualification columns.
    ''' </summary>
    Public Shared Function InsertMaintainDefinition(ByVal ds As ISHDataSource, ByVal dr As DataRow) As Guid
        Return InsertMaintainDefinition(ds, dr("NUMBER_EB0"), dr("NUMBER_EB1"), dr("NAME"), dr("DESCRIPTION"), dr("LEGAL_BASE"), dr("LEGAL_DESCRIPTION"), dr("AUVA_DESCRIPTION"), dr("MAIN_QUALIFICATION"), dr("ADDITIONAL_QUALIFICATION"), dr("SORT"))
    End Function

    Public Shared Function InsertMaintainDefinition(ByVal ds As ISHDataSource, ByVal number As Object, ByVal subNr As Object, ByVal name As Object, ByVal desc As Object, ByVal legalBase As Object, ByVal legalDesc As Object, ByVal AuvaDesc As Object, ByVal mainQual As Object, ByVal AddQual As Object, ByVal sort As Object) As Guid
        ' A fresh GUID is created and returned. DBNull arguments become empty strings, as in
        ' UpdateQualification, and the key reaches the manager through AddWhereParameter.
        Dim newGuid As Guid = Guid.NewGuid
        If IsDBNull(number) Then number = ""
        If IsDBNull(subNr) Then subNr = ""
        If IsDBNull(name) Then name = ""
        If IsDBNull(desc) Then desc = ""
        If IsDBNull(legalBase) Then legalBase = ""
        If IsDBNull(legalDesc) Then legalDesc = ""
        If IsDBNull(AuvaDesc) Then AuvaDesc = ""
        If IsDBNull(mainQual) Then mainQual = ""
        If IsDBNull(AddQual) Then AddQual = ""
        If IsDBNull(sort) Then sort = ""
        Dim manager As New ISH.BLL.InsertUpateManager(ds, "ish_torranor.OT_WI_QUALIFICATION")
        manager.AddWhereParameter("ID", newGuid)
        manager.AddDataParameter("NUMBER_EB0", number)
        manager.AddDataParameter("NUMBER_EB1", subNr)
        manager.AddDataParameter("NAME", name)
        manager.AddDataParameter("DESCRIPTION", desc)
        manager.AddDataParameter("LEGAL_BASE", legalBase)
        manager.AddDataParameter("LEGAL_DESCRIPTION", legalDesc)
        manager.AddDataParameter("AUVA_DESCRIPTION", AuvaDesc)
        manager.AddDataParameter("MAIN_QUALIFICATION", mainQual)
        manager.AddDataParameter("ADDITIONAL_QUALIFICATION", AddQual)
        manager.AddDataParameter("SORT", sort)
        manager.PerformInsert()
        Return newGuid
    End Function

    ' ######################################################################################################
    ' ### WI Ranges
    ' ######################################################################################################

    Public Shared Function SelectAllRanges(ByVal ds As ISHDataSource) As DataTable
        ' All ranges, ordered by their SORT text.
        Dim sql As String = "SELECT * FROM @schema.OT_WI_RANGE" & vbCrLf
        sql &= "ORDER BY SORT"
        Return ds.RunQuery(PrepareSql(sql))
    End Function

    ' ######################################################################################################
    ' ### Hilfsfunktionen
    ' ######################################################################################################

    Public Shared Function GetNameForMTState(ByVal State As MTStates) As String
        ' German display names for the states. Any state not listed maps to "Nicht definiert".
        Select Case State
            Case MTStates.Opened : Return "Offen"
            Case MTStates.Closed : Return "Abgeschlossen"
            Case MTStates.Canceled : Return "Abgebrochen"
            Case MTStates.Inactive : Return "nicht gestartet"
            Case MTStates.Queued : Return "Anstehend"
            Case MTStates.Exceeded : Return "Überschritten"
            Case MTStates.Suspended : Return "Zurückgestellt"
            Case MTStates.Incomplete : Return "nicht durchgeführt"
            Case MTStates.OptionalCompleted : Return "Bedarfswartung durchgeführt"
            Case Else : Return "Nicht definiert"
        End Select
    End Function


    ''' <summary>
    ''' Status colors for the list. Incomplete and any other unlisted state return a default Color,
    ''' which has all channels 0.
    ''' </summary>
    Public Shared Function GetColorForMTState(ByVal state As MTStates) As System.Windows.Media.Color
        Select Case state
            Case MTStates.Inactive : Return System.Windows.Media.Colors.LightGray
            Case MTStates.Opened : Return System.Windows.Media.Colors.Green
            Case MTStates.Closed : Return System.Windows.Media.Colors.Blue
            Case MTStates.Canceled : Return System.Windows.Media.Colors.LightGray
            Case MTStates.Queued : Return System.Windows.Media.Colors.LightSalmon
            Case MTStates.Exceeded : Return System.Windows.Media.Colors.LightCoral
            Case MTStates.Suspended : Return System.Windows.Media.Colors.Purple
            Case MTStates.OptionalCompleted : Return System.Windows.Media.Colors.YellowGreen
            Case Else : Return New System.Windows.Media.Color
        End Select
    End Function

    ''' <summary>
    ''' initial = übermittelte Datum von DateLast nehmen
    ''' </summary>
    ''' <param name="ds">ISHDataSource</param>
    ''' <param name="Interval">Intervall</param>
    ''' <param name="IntervalType">IntervallTyp</param>
    ''' <param name="DateLast">das Datum von wann oder es wird mit dem heutigen Datum angerechnet</param>
    ''' <param name="Zeit">Zeittermin von: wenn vorhanden</param>
    ''' <param name="Endzeit">Zeittermin bis: wenn vorhanden</param>
    ''' <returns>DateTime?</returns>
    ''' <remarks></remarks>
    Public Shared Function CalculateNextDate(ByVal ds As ISHDataSource, ByVal Interval As Single, ByVal IntervalType As MTIntervalTypes, ByVal DateLast As Date, Optional ByVal Zeit As String = "", Optional ByVal Endzeit As String = "") As Date?
        ' Returns the next due date after DateLast. Interval 0, NichtDefiniert and Bedarf return
        ' Nothing. For the fixed-period types the period is divided by Interval, so Interval
        ' counts occurrences per period: Woechentlich with Interval 2 gives 3.5 days. For Tage,
        ' Wochen, Monate and Jahre, Interval multiplies instead: Wochen with Interval 3 gives 21
        ' days.
        If Interval = 0 OrElse IntervalType = MTIntervalTypes.NichtDefiniert OrElse IntervalType = MTIntervalTypes.Bedarf Then Return Nothing

        Dim tsp As TimeSpan
        Dim result As Date
        Dim appendDays As Boolean = False

        Select Case IntervalType
            Case MTIntervalTypes.Taeglich : tsp = New TimeSpan(1, 0, 0, 0)
            Case MTIntervalTypes.Woechentlich : tsp = New TimeSpan(7, 0, 0, 0)
            ' Calendar periods are measured as the span to the same day one period later, so a
            ' month is 28 to 31 days depending on DateLast.
            Case MTIntervalTypes.Quartal : tsp = DateLast.AddMonths(3) - DateLast
            Case MTIntervalTypes.QuartalAnfangEnde
                ' The quarter-end and month-end types skip the Interval division. They return the
                ' last day of the month three months (or one month) ahead, keeping the time of
                ' day.
                Dim tdate As Date = DateLast.AddMonths(3)
                Return New Date(tdate.Year, tdate.Month, System.DateTime.DaysInMonth(tdate.Year, tdate.Month), tdate.Hour, tdate.Minute, tdate.Second)
            Case MTIntervalTypes.Monatlich : tsp = DateLast.AddMonths(1) - DateLast
            Case MTIntervalTypes.MonatlichAnfangEnde
                Dim tdate As Date = DateLast.AddMonths(1)
                Return New Date(tdate.Year, tdate.Month, System.DateTime.DaysInMonth(tdate.Year, tdate.Month), tdate.Hour, tdate.Minute, tdate.Second)
            Case MTIntervalTypes.ZweiMonatlich : tsp = DateLast.AddMonths(2) - DateLast
            Case MTIntervalTypes.Halbjaehrlich : tsp = DateLast.AddMonths(6) - DateLast
            Case MTIntervalTypes.Jaehrlich : tsp = DateLast.AddMonths(12) - DateLast
            Case MTIntervalTypes.TaeglichWT
                ' Konfiguration lesen
                Dim config As String = SelectIntervallTypeConfig(ds, IntervalType)
                ' An empty configuration defaults to Monday to Friday. The mask has seven
                ' characters, Monday first, and 'x' marks a working day.
                If config = String.Empty Then config = "xxxxx--"

                ' kürzesten Zeitraum ausrechnen
                Dim dayOfWeek As Integer = DateLast.DayOfWeek
                If dayOfWeek = 0 Then dayOfWeek = 7

                ' dayCount advances to the next marked day; mask index (dayOfWeek + dayCount - 1)
                ' mod 7 is the day dayCount days ahead. Example with "xxxxx--" on a Friday:
                ' indexes 5 and 6 are '-' and index 0 (Monday) is 'x', so dayCount is 3. At most 7
                ' days are tried.
                Dim dayCount As Integer = 1
                While config.ToLower.Substring((dayOfWeek + dayCount - 1) Mod 7, 1) <> "x" And dayCount < 7
                    dayCount += 1
                End While
                ' With a start time (HHmm), the result lands on that time of the next working day.
                ' If an end time is set too, Interval is read as minutes, and DateLast plus
                ' Interval is returned while it stays within the end time. Example: Interval 30,
                ' DateLast 16:45 and Endzeit "1700" give 17:15, which is past the end, so the next
                ' working day at Zeit follows.
                If Zeit <> String.Empty Then
                    If Endzeit <> String.Empty Then
                        ' erstmal +-Interval versuchen
                        Dim endTZeit As New TimeSpan(Endzeit.Substring(0, 2), Endzeit.Substring(2, 2), 0)
                        Dim intervallTsp As New TimeSpan(0, Interval, 0)
                        Dim dateLastInterval = DateLast.Add(intervallTsp)
                        If dateLastInterval.TimeOfDay <= endTZeit Then Return dateLastInterval
                        Dim nextDate As Date = DateLast.AddDays(dayCount)
                        Return New Date(nextDate.Year, nextDate.Month, nextDate.Day, Zeit.Substring(0, 2), Zeit.Substring(2, 2), 0)
                    Else
                        Dim nextDate As Date = DateLast.AddDays(dayCount)
                        Return New Date(nextDate.Year, nextDate.Month, nextDate.Day, Zeit.Substring(0, 2), Zeit.Substring(2, 2), 0)
                    End If
                Else
                    ' Without times the step is dayCount whole days; the general division by
                    ' Interval below still applies.
                    tsp = New TimeSpan(dayCount, 0, 0, 0)
                End If
            Case MTIntervalTypes.Jaehrig2 : tsp = DateLast.AddYears(2) - DateLast
            Case MTIntervalTypes.Jaehrig3 : tsp = DateLast.AddYears(3) - DateLast
            Case MTIntervalTypes.Jaehrig5 : tsp = DateLast.AddYears(5) - DateLast
            Case MTIntervalTypes.Jaehrig10 : tsp = DateLast.AddYears(10) - DateLast
            Case MTIntervalTypes.Jaehrig4 : tsp = DateLast.AddYears(4) - DateLast
            Case MTIntervalTypes.Jaehrig6 : tsp = DateLast.AddYears(6) - DateLast
            Case MTIntervalTypes.Jaehrig12 : tsp = DateLast.AddYears(12) - DateLast
            Case MTIntervalTypes.VierMonatlich : tsp = DateLast.AddMonths(4) - DateLast
            Case MTIntervalTypes.ZweiWoechentlich : tsp = DateLast.AddDays(14) - DateLast
            Case MTIntervalTypes.Jaehrig2halb : tsp = DateLast.AddMonths(30) - DateLast
            Case MTIntervalTypes.Tage
                appendDays = True
                tsp = DateLast.AddDays(1 * Interval) - DateLast
            Case MTIntervalTypes.Wochen
                appendDays = True
                tsp = DateLast.AddDays(7 * Interval) - DateLast
            Case MTIntervalTypes.Monate
                appendDays = True
                tsp = DateLast.AddMonths(1 * Interval) - DateLast
            Case MTIntervalTypes.Jahre
                appendDays = True
                tsp = DateLast.AddYears(1 * Interval) - DateLast
            Case MTIntervalTypes.Bedarf
                ' Kein Folgeintervall
        End Select

        ' appendDays types add the full span. The others add the span divided by Interval, and a
        ' fractional day count is kept by AddDays as hours.
        If appendDays Then
            result = DateLast.AddDays(tsp.TotalDays)
        Else
            result = DateLast.AddDays(tsp.TotalDays / Interval)
        End If

        Return result

    End Function

    '####### CalculateNextLast
    ''' <summary>
    ''' Berechnet das Datum von wann gemäss MTDate und MTintervall
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="Interval"></param>
    ''' <param name="IntervalType"></param>
    ''' <param name="DateMT"></param>
    ''' <param name="Zeit"></param>
    ''' <param name="Endzeit"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CalculateNextLast(ByVal ds As ISHDataSource, ByVal Interval As Single, ByVal IntervalType As MTIntervalTypes, ByVal DateMT As Date, Optional Zeit As String = "", Optional Endzeit As String = "") As DateTime?
        ' Mirror of CalculateNextDate: steps back from the due date DateMT to the preceding date.
        ' Interval rules and Nothing cases are the same: a divisor for fixed periods, a multiplier
        ' for Tage, Wochen, Monate and Jahre.
        If Interval = 0 OrElse IntervalType = MTIntervalTypes.NichtDefiniert OrElse IntervalType = MTIntervalTypes.Bedarf Then Return Nothing

        Dim tsp As TimeSpan
        Dim result As Date
        Dim appendDays As Boolean = False

        Select Case IntervalType
            Case MTIntervalTypes.Taeglich : tsp = New TimeSpan(1, 0, 0, 0)
            Case MTIntervalTypes.Woechentlich : tsp = New TimeSpan(7, 0, 0, 0)
            Case MTIntervalTypes.Quartal : tsp = DateMT - DateMT.AddMonths(-3)
            Case MTIntervalTypes.QuartalAnfangEnde
                ' The quarter-end and month-end types return the last day of the month three
                ' months (or one month) earlier, keeping the time of day.
                Dim tdate As Date = DateMT.AddMonths(-3)
                Return New Date(tdate.Year, tdate.Month, System.DateTime.DaysInMonth(tdate.Year, tdate.Month), tdate.Hour, tdate.Minute, tdate.Second)
            Case MTIntervalTypes.Monatlich : tsp = DateMT - DateMT.AddMonths(-1)
            Case MTIntervalTypes.MonatlichAnfangEnde
                Dim tdate As Date = DateMT.AddMonths(-1)
                Return New Date(tdate.Year, tdate.Month, System.DateTime.DaysInMonth(tdate.Year, tdate.Month), tdate.Hour, tdate.Minute, tdate.Second)
            Case MTIntervalTypes.ZweiMonatlich : tsp = DateMT - DateMT.AddMonths(-2)
            Case MTIntervalTypes.Halbjaehrlich : tsp = DateMT - DateMT.AddMonths(-6)
            Case MTIntervalTypes.Jaehrlich : tsp = DateMT - DateMT.AddMonths(-12)
            Case MTIntervalTypes.TaeglichWT
                ' Konfiguration lesen
                Dim config As String = SelectIntervallTypeConfig(ds, IntervalType)
                If config = String.Empty Then config = "xxxxx--"

                ' kürzesten Zeitraum ausrechnen
                Dim dayOfWeek As Integer = DateMT.DayOfWeek
                If dayOfWeek = 0 Then dayOfWeek = 7

                ' Backward search: mask index (dayOfWeek - dayCount + 6) mod 7 is the day dayCount
                ' days before. Example with "xxxxx--" on a Monday: Sunday and Saturday are '-' and
                ' Friday is 'x', so dayCount is 3.
                Dim dayCount As Integer = 1
                While config.ToLower.Substring((dayOfWeek - dayCount + 6) Mod 7, 1) <> "x" And dayCount < 7
                    dayCount += 1
                End While
                ' With both times set, DateMT minus Interval minutes is returned when its time of
                ' day is not earlier than the time built from Zeit; otherwise the previous working
                ' day at Endzeit is returned. With only Zeit, the previous working day at Zeit is
                ' returned.
                If Zeit <> String.Empty Then
                    If Endzeit <> String.Empty Then
                        Dim endTZeit As New TimeSpan(Zeit.Substring(0, 2), Zeit.Substring(2, 2), 0)
                        Dim intervallTsp As New TimeSpan(0, Interval, 0)
                        Dim dateLastInterval = DateMT.Add(-intervallTsp)
                        If dateLastInterval.TimeOfDay >= endTZeit Then Return dateLastInterval
                        Dim nextDate As Date = DateMT.AddDays(-dayCount)
                        Return New Date(nextDate.Year, nextDate.Month, nextDate.Day, Endzeit.Substring(0, 2), Endzeit.Substring(2, 2), 0)
                    Else
                        Dim nextDate As Date = DateMT.AddDays(-dayCount)
                        Return New Date(nextDate.Year, nextDate.Month, nextDate.Day, Zeit.Substring(0, 2), Zeit.Substring(2, 2), 0)
                    End If
                Else
                    tsp = New TimeSpan(dayCount, 0, 0, 0)
                End If
            Case MTIntervalTypes.Jaehrig2 : tsp = DateMT - DateMT.AddYears(-2)
            Case MTIntervalTypes.Jaehrig3 : tsp = DateMT - DateMT.AddYears(-3)
            Case MTIntervalTypes.Jaehrig5 : tsp = DateMT - DateMT.AddYears(-5)
            Case MTIntervalTypes.Jaehrig10 : tsp = DateMT - DateMT.AddYears(-10)
            Case MTIntervalTypes.Jaehrig4 : tsp = DateMT - DateMT.AddYears(-4)
            Case MTIntervalTypes.Jaehrig6 : tsp = DateMT - DateMT.AddYears(-6)
            Case MTIntervalTypes.Jaehrig12 : tsp = DateMT - DateMT.AddYears(-12)
            Case MTIntervalTypes.VierMonatlich : tsp = DateMT - DateMT.AddMonths(-4)
            Case MTIntervalTypes.ZweiWoechentlich : tsp = DateMT - DateMT.AddDays(-14)
            Case MTIntervalTypes.Jaehrig2halb : tsp = DateMT - DateMT.AddMonths(-30)
            Case MTIntervalTypes.Tage
                appendDays = True
                tsp = DateMT - DateMT.AddDays(-1 * Interval)
            Case MTIntervalTypes.Wochen
                appendDays = True
                tsp = DateMT - DateMT.AddDays(-7 * Interval)
            Case MTIntervalTypes.Monate
                appendDays = True
                tsp = DateMT - DateMT.AddMonths(-1 * Interval)
            Case MTIntervalTypes.Jahre
                appendDays = True
                tsp = DateMT - DateMT.AddYears(-1 * Interval)
            Case MTIntervalTypes.Bedarf
                ' Kein Folgeintervall
        End Select

        ' appendDays types subtract the full span; the others subtract the span divided by
        ' Interval.
        If appendDays Then
            result = DateMT.AddDays(-tsp.TotalDays)
        Else
            result = DateMT.AddDays(-tsp.TotalDays / Interval)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Fills dateMT and dateLast from one known date. With isNext, the known date is the due date
    ''' and the preceding date is derived; otherwise it is the last date and the next due date is
    ''' derived. Returns True when the calculation failed: no due date, or no last date for a
    ''' non-Bedarf interval type.
    ''' </summary>
    Public Shared Function CheckDates(ByVal ds As ISHDataSource,
                                      ByVal intervall As Integer,
                                      ByVal intervallType As Integer,
                                      ByRef dateMT As Nullable(Of Date),
                                      ByRef dateLast As Nullable(Of Date),
                                      ByVal dateNextLast As Date,
                                      ByVal isNext As Boolean,
                                      Optional ByVal Zeit As String = "",
                                      Optional ByVal Endzeit As String = "") As Boolean

        ' ist es weit her diese Berechnung so zu machen aber müsste man jedesmal mehr Datenbankaktionen durchführen wie momentan benötigen

        'Zeit bekommen und wenn gegeben dann Zeit korrigieren
        If Zeit <> String.Empty AndAlso dateNextLast.TimeOfDay = New TimeSpan(0) Then
            ' A date at exactly midnight counts as having no time, so the definition's start time
            ' Zeit (HHmm) is applied to it.
            dateNextLast = New Date(dateNextLast.Year, dateNextLast.Month, dateNextLast.Day, Zeit.Substring(0, 2), Zeit.Substring(2, 2), 0)
        End If

        If isNext Then
            dateMT = dateNextLast
            dateLast = DBLayerWI.CalculateNextLast(ds, intervall, intervallType, dateNextLast, Zeit, Endzeit)
        Else
            dateMT = DBLayerWI.CalculateNextDate(ds, intervall, intervallType, dateNextLast, Zeit, Endzeit)
            dateLast = dateNextLast
        End If


        Return Not dateMT.HasValue OrElse (intervallType <> MTIntervalTypes.Bedarf AndAlso Not dateLast.HasValue)
    End Function

    Public Shared Function SelectIncompleteMaintains(ByVal ds As ISHDataSource, ByVal useDateRemindAsNextDate As Boolean) As DataTable
        Dim sql = ""
        sql &= "select * from" & vbCrLf
        sql &= "(" & vbCrLf
        ' Returns open instances (state 10) of definitions with CONTINUE_ON_EXCEEDED set whose
        ' following date is already past. That date is computed in the database by
        ' CalculateNextDate from either the reminder or the due date, and compared with the
        ' current time in X14 form.
        sql &= "	select *, dbo.ToX14Date(getdate()) as [now],[ISH_TORRANOR].[CalculateNextDate](" & If(useDateRemindAsNextDate, "INS_DATEREMIND", "INS_DATEMT") & ",INTERVALL,INTERVALL_TYPE_ID,0) as DateNext" & vbCrLf
        sql &= "	from ish_torranor.mt_inslist" & vbCrLf
        sql &= "	where ins_state = 10 and ISNULL([CONTINUE_ON_EXCEEDED],0) <> 0 " & vbCrLf
        sql &= ") as xx" & vbCrLf
        sql &= "where DateNext < [now]" & vbCrLf
        Return ds.RunQuery(sql)
    End Function

    ' ######################################################################################################
    ' ### Winterdienst-Zuständigkeit
    ' ######################################################################################################

    Public Shared Function SelectWinterdienstByHID(ByVal ds As ISHDataSource, ByVal hid As String) As DataTable
        Dim sql = ""
        ' Returns the descendants of the HID through LIKE hid + "-%", with each element's name
        ' twice for two display columns and its state. The element itself is not included.
        sql &= "select p.NAME as NUTZUNG_NAME,p.NAME as NUTZUNG_DISPLAYNAME,p.HID,p.STATE from ISH_TORRANOR.PIDX as p" & vbCrLf
        sql &= "where p.HID like @hid" & vbCrLf
        Return ds.RunQuery(sql, ds.GetNewParameter("@hid", hid & "-%"), ds.GetNewParameter("@asgid", FixedGUIDs.WD_ZustaendigkeitAssignUID))
    End Function

    Public Shared Function SelectTemplateAtvValuesPerKst(ByVal ds As ISHDataSource) As DataTable
        ' For each assignment, element and cost center, sums the template values stored under keys
        ' 'ATV_POS_TEMPL_VZ_' plus a position ID, using the effort value where a position has no
        ' template value. A HID in ATV_Auftrag_Zuw may carry a suffix after '@', which is cut off
        ' before matching PIDX. The assignment comes from rows whose KEY is 'MTASSIGNUID' and is
        ' compared case-insensitively.
        Dim sql = "select 
LOWER([VALUE]) as ASSIGN_UID,p.HID,p.UID,kost.ID as KOSTENSTELLE_ID,kost.NAME KOSTENSTELLE_NAME,SUM(isnull(vorlWert.Wert,aufw.wert)) as SummeWert
from ATV_Auftrag_Zuw zuw
inner join ATV_Auftrag pos on zuw.AuftragID = pos.ParentID
inner join ATV_Aufwand aufw on pos.ID = aufw.AuftragID
inner join ISH_TORRANOR.PIDX p on p.HID = LEFT(zuw.hid, CASE 
														WHEN CHARINDEX('@', zuw.hid) > 0 THEN CHARINDEX('@', zuw.hid) - 1
														ELSE LEN(zuw.hid)
													END)
left join 
(
	select CONVERT(int,[VALUE]) as Wert, CONVERT(int,replace([KEY],'ATV_POS_TEMPL_VZ_','')) as PosID, ASSIGN_UID,PIDX_UID
	from ISH_TORRANOR.OT_MT_ASSIGN_ELEMENTDATA where [KEY] like 'ATV_POS_TEMPL_VZ_%'

) as VorlWert on pos.ID = VorlWert.PosID and lower(VorlWert.ASSIGN_UID) = LOWER([VALUE]) and p.UID = VorlWert.PIDX_UID
left join T_KOSTEN kost on pos.Kostenstelle = kost.ID
where [KEY]='MTASSIGNUID'
group by LOWER([VALUE]),p.HID,p.UID,kost.ID,kost.NAME
order by kost.ID"
        Return ds.RunQuery(sql)
    End Function

End Class
End Namespace

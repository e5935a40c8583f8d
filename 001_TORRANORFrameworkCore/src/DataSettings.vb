' Reads, deletes and writes rows of the SETTINGS table, addressed by key, name and app space, and
' optionally by user or type. Some lookups delegate to ISH.BLL.FMTorranor.DataSettings. The
' type-aware overload instead falls back from the most specific row to more general ones. Keys and
' Names hold the strings stored in the KEY and NAME columns. SpecialFunctions builds on these to
' read and store the symbol representation id per user or per app space, falling back to
' FixedGUIDs.SymbolRepresentation.
Imports ISH.XMLStructure
Imports ISH.BLL
Imports System.Data.Common

Public Class DataSettings
    Inherits Data

    ''' <summary>
    ''' Delegates to ISH.BLL.FMTorranor.DataSettings.
    ''' </summary>
    Public Shared Function SelectSetting(ByVal ds As ISHDataSource, ByVal key As String, ByVal name As String, ByVal appSpaceId As Guid) As String

        Return ISH.BLL.FMTorranor.DataSettings.SelectSetting(ds, key, name, appSpaceId)

    End Function

    Public Shared Function SelectSetting(ByVal ds As ISHDataSource, ByVal key As String, ByVal name As String, ByVal appSpaceId As Guid, ByVal userId As Integer) As String

        Return ISH.BLL.FMTorranor.DataSettings.SelectSetting(ds, key, name, appSpaceId, userId)

    End Function

    ''' <summary>
    ''' Passing -1 adds no USER_ID clause, so the rows for every user and the row with no user are
    ''' all deleted.
    ''' </summary>
    Public Shared Sub DeleteSetting(ByVal ds As ISHDataSource, ByVal key As String, ByVal name As String, ByVal appSpaceId As Guid)

        DeleteSetting(ds, key, name, appSpaceId, -1)

    End Sub

    Public Shared Sub DeleteSetting(ByVal ds As ISHDataSource, ByVal key As String, ByVal name As String, ByVal appSpaceId As Guid, ByVal userId As Integer)

        Dim sql As String = "DELETE FROM @schema.SETTINGS WHERE [KEY] = @key AND NAME = @name AND APPSPACE_UID = @appid"
        Dim parameters As New List(Of DbParameter)

        parameters.Add(ds.GetNewParameter("@key", key))
        parameters.Add(ds.GetNewParameter("@name", name))
        parameters.Add(ds.GetNewParameter("@appid", appSpaceId))

        ' userId selects the scope: above 0 deletes only that user's row, 0 deletes only the row
        ' with a NULL user, and a negative value deletes regardless of user.
        If userId > 0 Then
            sql &= " and USER_ID = @userid"
            parameters.Add(ds.GetNewParameter("@userid", userId))
        ElseIf userId = 0 Then
            sql &= " and USER_ID is NULL"
        End If

        sql = Data.PrepareSql(sql)
        ' Run through RunQuery. A DELETE yields no rows, so the returned result is ignored.
        ds.RunQuery(sql, parameters.ToArray())

    End Sub

    ''' <summary>
    ''' Looks up a value in three tiers: first an exact app space plus type match, then a row tied
    ''' to only one of them, then a global row. It returns String.Empty if none exists.
    ''' </summary>
    Public Shared Function SelectSetting(ByVal ds As ISHDataSource, ByVal key As String, ByVal name As String, ByVal appSpaceId As Guid, ByVal typeUID As Guid) As String

        Dim result As String
        Dim sql As String = "SELECT * FROM @schema.SETTINGS WHERE [KEY]=@key AND NAME=@name AND APPSPACE_UID=@appid AND TYPE_UID=@typeid"
        Dim dt As DataTable = ds.RunQuery(Data.PrepareSql(sql), New DbParameter() {ds.GetNewParameter("@key", key), ds.GetNewParameter("@name", name), ds.GetNewParameter("@appid", appSpaceId), ds.GetNewParameter("@typeid", typeUID)})

        If dt.Rows.Count > 0 Then
            ' Only the first matching row's VALUE is used.
            result = CStr(dt.Rows(0)("VALUE"))
        Else
            ' Second tier: a row for the type with no app space, or for the app space with no
            ' type. With no ORDER BY, which one wins when both exist depends on the row order the
            ' query returns.
            sql = "Select * FROM @schema.SETTINGS WHERE [KEY]=@key AND NAME=@name AND ((APPSPACE_UID IS NULL AND TYPE_UID=@typeid) OR (TYPE_UID IS NULL AND APPSPACE_UID=@appid))"
            dt = ds.RunQuery(Data.PrepareSql(sql), New DbParameter() {ds.GetNewParameter("@key", key), ds.GetNewParameter("@name", name), ds.GetNewParameter("@appid", appSpaceId), ds.GetNewParameter("@typeid", typeUID)})
            If dt.Rows.Count > 0 Then
                result = CStr(dt.Rows(0)("VALUE"))
            Else
                ' Final tier: the global default, bound to neither app space nor type.
                sql = "Select * FROM @schema.SETTINGS WHERE [KEY]=@key AND NAME=@name AND APPSPACE_UID IS NULL AND TYPE_UID IS NULL"
                dt = ds.RunQuery(Data.PrepareSql(sql), New DbParameter() {ds.GetNewParameter("@key", key), ds.GetNewParameter("@name", name)})
                If dt.Rows.Count > 0 Then
                    result = CStr(dt.Rows(0)("VALUE"))
                Else
                    result = String.Empty
                End If
            End If
        End If

        Return result

    End Function

    ''' <summary>
    ''' String values stored in the SETTINGS KEY column.
    ''' </summary>
    Public Class Keys
        Public Const INVENTAR As String = "INVENTAR"
        Public Const ITDOC As String = "ITDOC"
        Public Const APPSPACE_ As String = "APPSPACE_"
        Public Const DOCVIEWER As String = "DOCVIEWER"
        Public Const ELEMENTINFOSHEET_MT_TAB_NAME As String = "ELEMENTINFOSHEET_MT_TAB_NAME"
        Public Const WI_MGD As String = "WI_MGD"
        Public Const WI As String = "WI"
        Public Const MTTREE As String = "MTTREE"
        Public Const TORRANOR_SYMB As String = "TORRANOR_SYMB"
    End Class

    ''' <summary>
    ''' String values stored in the SETTINGS NAME column, used together with a key from Keys.
    ''' </summary>
    Public Class Names
        Public Const INVENTAR_CLEAR_ANWENDER_ON_STORE As String = "INVENTAR_CLEAR_ANWENDER_ON_STORE"
        Public Const INVENTAR_CLEAR_STANDORT_ON_DELETED_STORE As String = "INVENTAR_CLEAR_STANDORT_ON_DELETED_STORE"
        Public Const ITDOC_CLEAR_ANWENDER_ON_STORE As String = "ITDOC_CLEAR_ANWENDER_ON_STORE"
        Public Const ITDOC_Show_Component_Reference_Message As String = "ITDOC_Show_Component_Reference_Message"
        Public Const ITDOC_PRESERVE_ABTEILUNG_ON_STORE As String = "ITDOC_PRESERVE_ABTEILUNG_ON_STORE"
        Public Const APPSPACE_DEFAULTSORTTYPE As String = "APPSPACE_DEFAULTSORTTYPE"
        Public Const ELEMENTINFOSHEET_MT_TAB_NAME As String = "ELEMENTINFOSHEET_MT_TAB_NAME"
        Public Const ITDOC_MULTICOPY_CHECKCOUNT As String = "ITDOC_MULTICOPY_CHECKCOUNT"
        Public Const ITDOC_NUMMER_PREFIX As String = "ITDOC_NUMMER_PREFIX"
        Public Const ITDOC_USE_MANDANT_FOR_ABTEILUNG As String = "ITDOC_USE_MANDANT_FOR_ABTEILUNG"
        Public Const DOC_OPENINEDITMODE As String = "DOC_OPENINEDITMODE"
        Public Const ATV_Bereich_Maengel As String = "ATV_Bereich_Maengel"
        Public Const ATV_Bereich_Unterweisungen As String = "ATV_Bereich_Unterweisungen"
        Public Const DEFAULT_CONTINUE_ON_EXCEEDED As String = "DEFAULT_CONTINUE_ON_EXCEEDED"
        Public Const MTTREE_SHOWONLYSTARTED As String = "MTTREE_SHOWONLYSTARTED"
        Public Const ITDOC_SHORTCUT_REPORTS As String = "ITDOC_SHORTCUT_REPORTS"
        Public Const ITDOC_DEFAULT_SYSTEM As String = "ITDOC_DEFAULT_SYSTEM"
        Public Const ITDOC_SET_LAGER_AUTOMATIC As String = "ITDOC_SET_LAGER_AUTOMATIC"
        Public Const ITDOC_SET_ROOM_FROM_ANWENDER As String = "ITDOC_SET_ROOM_FROM_ANWENDER"
        Public Const ITDOC_UNIQUE_NUMBER As String = "ITDOC_UNIQUE_NUMBER"
        Public Const SYMB_REPRESENTATION As String = "SYMB_REPRESENTATION"
        Public Const REPORT_RKVVIEWWEB_URL As String = "REPORT_RKVVIEWWEB_URL"
    End Class

    ''' <summary>
    ''' Helpers for the symbol representation setting stored under TORRANOR_SYMB /
    ''' SYMB_REPRESENTATION.
    ''' </summary>
    Public Class SpecialFunctions

        Public Shared Function GetSymbRepresentation(ByVal ds As ISHDataSource, ByVal appspace As ApplicationSpace) As Guid

            ' Resolves for the user currently signed in through the app space's security provider.
            Return GetSymbRepresentation(ds, appspace.Id, appspace.SecurityProvider.RKVSecurityProperty.CurrentUser.ID)

        End Function

        Public Shared Function GetSymbRepresentation(ByVal ds As ISHDataSource, ByVal appspaceId As Guid, ByVal userId As Integer) As Guid

            ' The fixed default is returned when no setting exists or when the stored id is no
            ' longer usable.
            Dim symbRepId As Guid = FixedGUIDs.SymbolRepresentation
            ' A user-specific setting takes precedence. If there is none, the app-space-level
            ' lookup without a user is tried.
            Dim value As String = DataSettings.SelectSetting(ds, Keys.TORRANOR_SYMB, Names.SYMB_REPRESENTATION, appspaceId, userId)

            If value = String.Empty Then
                value = DataSettings.SelectSetting(ds, Keys.TORRANOR_SYMB, Names.SYMB_REPRESENTATION, appspaceId)
            End If

            If value <> String.Empty Then
                ' The stored VALUE must be in Guid format; New Guid throws FormatException
                ' otherwise.
                symbRepId = New Guid(value)
                ' A stored id that no longer exists or is not visible in this app space falls back
                ' to the default. The default itself is never checked.
                If symbRepId <> FixedGUIDs.SymbolRepresentation AndAlso Not ExistsSymbRepresentation(ds, symbRepId, appspaceId) Then
                    symbRepId = FixedGUIDs.SymbolRepresentation
                End If
            End If

            Return symbRepId

        End Function

        ''' <summary>
        ''' Reports whether the representation exists and is usable in the app space. The Boolean is
        ''' returned boxed as Object.
        ''' </summary>
        Public Shared Function ExistsSymbRepresentation(ByVal ds As ISHDataSource, ByVal symbRepId As Guid, ByVal appspaceId As Guid) As Object

            Dim exists As Boolean = False
            ' The schema is written literally here and the text is not passed through PrepareSql.
            Dim sql As String = "SELECT  srep.UID FROM ISH_torranor.[MARKUP_SYMBOL_REPRESENTATION] srep" & vbCrLf
            sql &= "left join ISH_torranor.SEC_ASSIGN sas on (srep.UID = sas.Id1 and sas.XID = 11)" & vbCrLf
            ' isnull(sas.Id2,@app)=@app accepts a representation with no assignment row at all,
            ' making it visible everywhere. It also accepts one with an assignment row whose Id2
            ' equals this app space.
            sql &= "where srep.UID = @uid and isnull(sas.Id2,@app) = @app"

            ' With no matching row, GetValue's result is Nothing or DBNull, both of which count as
            ' not existing.
            Dim result As Object = ds.GetValue(sql, New DbParameter() {ds.GetNewParameter("@uid", symbRepId), ds.GetNewParameter("@app", appspaceId)})

            If Not IsDBNull(result) AndAlso result IsNot Nothing Then
                exists = True
            End If

            Return exists

        End Function

        ''' <summary>
        ''' Stores the representation for one user by passing the user id through.
        ''' </summary>
        Public Shared Sub SetSymbRepresentationDefaultUser(ByVal ds As ISHDataSource, ByVal symbRepId As Guid, ByVal appspaceId As Guid, ByVal userid As Integer)

            SetSymbRepresentationDefault(ds, symbRepId, appspaceId, userid)

        End Sub

        ''' <summary>
        ''' The delete then insert replaces any earlier value in the same scope. userid 0 replaces
        ''' the app-space row with a NULL user. A positive userid replaces only that user's row.
        ''' </summary>
        Public Shared Sub SetSymbRepresentationDefault(ByVal ds As ISHDataSource, ByVal symbRepId As Guid, ByVal appspaceId As Guid, Optional ByVal userid As Integer = 0)

            DataSettings.DeleteSetting(ds, Keys.TORRANOR_SYMB, Names.SYMB_REPRESENTATION, appspaceId, userid)

            ' The table name is written literally rather than through the @schema placeholder.
            Dim manager As New InsertUpateManager(ds, "ish_torranor.SETTINGS")
            manager.AddDataParameter("KEY", Keys.TORRANOR_SYMB)
            manager.AddDataParameter("NAME", Names.SYMB_REPRESENTATION)
            manager.AddDataParameter("APPSPACE_UID", appspaceId)
            ' Stored as a Guid. GetSymbRepresentation reads it back as a string and parses it with
            ' New Guid.
            manager.AddDataParameter("VALUE", symbRepId)

            ' USER_ID is only set for a real user. Otherwise it stays unset, matching the USER_ID
            ' IS NULL clause DeleteSetting uses for 0.
            If userid > 0 Then
                manager.AddDataParameter("USER_ID", userid)
            End If

            manager.PerformInsert()

        End Sub

    End Class

End Class

' Reads, saves and deletes data highlight settings in SETTINGS_DATAHIGHLIGHT, keyed by INFO_UID
' and scoped to an application space. Each method runs on its own, so they can be called in any
' order. List fields travel as semicolon-joined strings: saving joins them and loading splits them
' again. Saving first checks whether the key exists, then inserts a row with creation stamps or
' updates the row in place.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.Common
Imports ISH.XMLStructure
Imports ISH.Reporting
Imports ISH.Arrays
Imports ISH.Enumerations
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.DataHighlightInfo

Namespace DataHighlight
Public Class DBLayerDataHighlight
    Inherits Data

    Public Shared Function SelectDataHighlightInfos(ds As ISHDataSource, appSpace As ApplicationSpace) As List(Of DataHighlightInfo)


        ' Only rows of the given application space are read, sorted by NAME, so the returned list
        ' keeps that order.
        Dim dtInfos As System.Data.DataTable = ds.RunQuery(Data.PrepareSql("select * from @schema.SETTINGS_DATAHIGHLIGHT where APPSPACE_UID=@appid order by NAME"),
                                                           {ds.GetNewParameter("@appid", appSpace.Id)})
        Dim liReturn As New List(Of DataHighlightInfo)

        'select all groups
        DataSec.SelectSecGroups(ds, appSpace.Id)

        For Each row In dtInfos.Rows
            Dim info As New DataHighlightInfo
            info.Id = row("INFO_UID")
            info.IsEnabled = row("IS_ENABLED")
            ' Every info built from a stored row is marked non-temporary.
            info.IsTemporary = False
            info.Category = row("CATEGORY").ToString
            info.Name = CStr(row("NAME"))
            ' Splitting on ';' reverses the Join in InsertUpdateDataHighlightInfo, so "A;B"
            ' becomes the list {"A","B"}.
            info.ElementHIDs = New List(Of String)(row("ELEMENT_HIDS").ToString.Split(";"c))
            info.ElementTypes = New List(Of String)(row("ELEMENT_TYPES").ToString.Split(";"c))
            ' The GUID is parsed from the column's text form.
            info.AssignType = New Guid(row("ASSIGN_TYPE").ToString)
            info.HighlightType = row("HIGHLIGHT_TYPE").ToString
            info.TextDepth = CInt(row("TEXT_DEPTH"))
            info.TextFilter = row("TEXT_FILTER").ToString
            info.AssignedGroups = row("ASSIGNED_GROUPS").ToString
            info.CRUid = row("CRUID")

            liReturn.Add(info)
        Next

        Return liReturn
    End Function

    ''' <summary>
    ''' Insert-or-update keyed by info.Id, stamping the current user and time as the change author
    ''' on both paths.
    ''' </summary>
    Public Shared Sub InsertUpdateDataHighlightInfo(ds As ISHDataSource, info As DataHighlightInfo, appSpaceUid As Guid)

        Dim currentUser As Integer = ISH.PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID

        ' The table is named with a fixed schema here, while the queries in this class use the
        ' @schema placeholder.
        Dim ium As New ISH.BLL.InsertUpateManager(ds, "ISH_TORRANOR.SETTINGS_DATAHIGHLIGHT")
        ium.AddDataParameter("IS_ENABLED", info.IsEnabled)
        ' An empty category is stored as NULL rather than as empty text. TEXT_FILTER below follows
        ' the same rule.
        ium.AddDataParameter("CATEGORY", If(info.Category <> String.Empty, info.Category, DBNull.Value))

        ium.AddDataParameter("NAME", info.Name)
        ' A list that is Nothing is stored as NULL. Otherwise its items are joined with ';', the
        ' form SelectDataHighlightInfos splits again.
        ium.AddDataParameter("ELEMENT_HIDS", If(info.ElementHIDs Is Nothing, DBNull.Value, Join(info.ElementHIDs.ToArray, ";")))
        ium.AddDataParameter("ELEMENT_TYPES", If(info.ElementTypes Is Nothing, DBNull.Value, Join(info.ElementTypes.ToArray, ";")))
        ium.AddDataParameter("ASSIGN_TYPE", info.AssignType)
        ium.AddDataParameter("HIGHLIGHT_TYPE", info.HighlightType)
        ium.AddDataParameter("TEXT_DEPTH", info.TextDepth)
        ium.AddDataParameter("TEXT_FILTER", If(info.TextFilter <> String.Empty, info.TextFilter, DBNull.Value))
        ium.AddDataParameter("ASSIGNED_GROUPS", info.AssignedGroups)

        ium.AddDataParameter("APPSPACE_UID", appSpaceUid)

        ium.AddDataParameter("CHUID", currentUser)
        ium.AddDataParameter("CHDAT", DateTime.Now)

        'check if info is in the database
        Dim entry As Object = ds.GetValue(PrepareSql("select info_uid from @schema.settings_datahighlight where info_uid=@infouid"),
                                          {ds.GetNewParameter("@infouid", info.Id)})

        ' A Nothing result from the lookup means no row exists. Only then are the creation stamps
        ' and the INFO_UID key added, so an update never rewrites them. An update matches the row
        ' by INFO_UID instead.
        If entry Is Nothing Then
            'Insert
            ium.AddDataParameter("CRUID", currentUser)
            ium.AddDataParameter("CRDAT", DateTime.Now)

            ium.AddDataParameter("INFO_UID", info.Id)

            ium.PerformInsert()
        Else
            'Update
            ium.AddWhereParameter("INFO_UID", info.Id)
            ium.PerformUpdate()

        End If

    End Sub

    ''' <summary>
    ''' Only info.Id is used, and the row with that INFO_UID is deleted.
    ''' </summary>
    Public Shared Sub DeteleDataHightlightInfo(ds As ISHDataSource, info As DataHighlightInfo)
        ds.ExcecuteNonQuery(PrepareSql("delete from @schema.SETTINGS_DATAHIGHLIGHT where INFO_UID=@infouid"),
                                          {ds.GetNewParameter("@infouid", info.Id)})
    End Sub


End Class
End Namespace

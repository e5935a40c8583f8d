' Keeps a list of highlight definitions for each application space and turns the enabled ones into
' per-element name values that are published to a collector plug-in, so a coloring view can mark
' the matching elements. PublishInfos first retracts every key it published for that space last
' time, by publishing Nothing under it. It then runs one SQL query per enabled definition, merges
' the rows, groups them by RKV_ID and publishes the joined names under each ID, remembering the
' IDs for the next retraction. Both publishing routines share the same retraction list and
' category name, and both end by notifying the two FLMan channels and setting the session values
' that switch property coloring on.
Imports TORRANOR.Framework.Core, ISH.PropertyValue
Imports ISH
Imports ISH.PlugInLib
Imports ISH.XMLStructure
Imports System.Collections.ObjectModel

Public Class ElementHighlightDataProvider

    ''' <summary>
    ''' IDs published for each application space in the last publish call. The dictionary is created
    ''' lazily and is used to retract those entries before the next publish, so old highlights do
    ''' not stay visible.
    ''' </summary>
    Private Shared m_PublishedEntries As Dictionary(Of ApplicationSpace, List(Of String))
    ''' <summary>
    ''' Highlight definitions keyed by application space Id and shared by all callers; an entry is
    ''' created on first access through Infos.
    ''' </summary>
    Private Shared m_Infos As New Dictionary(Of Guid, ObservableCollection(Of DataHighlightInfo.DataHighlightInfo))

    ''' <summary>
    ''' Returns the live collection for the space and adds an empty one on the first request, so
    ''' callers never get Nothing and any changes they make are seen by PublishInfos.
    ''' </summary>
    Public Shared ReadOnly Property Infos(ByVal appSpaceId As Guid) As ObservableCollection(Of DataHighlightInfo.DataHighlightInfo)
        Get
            If Not m_Infos.ContainsKey(appSpaceId) Then m_Infos.Add(appSpaceId, New ObservableCollection(Of DataHighlightInfo.DataHighlightInfo))
            Return m_Infos(appSpaceId)

        End Get
    End Property

    ''' <summary>
    ''' Removes the definitions flagged as temporary for one space. m_Infos is indexed directly
    ''' here, so an Id that was never requested through Infos raises KeyNotFoundException.
    ''' </summary>
    Public Shared Sub RemoveTemporaryInfos(appSpaceId As Guid)
        ' Iterates backwards so RemoveAt does not shift indexes still to be visited; with three
        ' items, removing index 1 leaves index 0 next and still valid.
        For k = m_Infos(appSpaceId).Count - 1 To 0 Step -1
            If (m_Infos(appSpaceId)(k).IsTemporary) Then
                m_Infos(appSpaceId).RemoveAt(k)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Rebuilds the highlight publication for one space from its enabled definitions. When
    ''' writeSessionValues is set, the definition lists are first stored in the session. Exceptions
    ''' are caught and shown through LogHandler, not rethrown.
    ''' </summary>
    Public Shared Sub PublishInfos(ByVal appSpace As ApplicationSpace, ByVal ds As ISHDataSource, ByVal writeSessionValues As Boolean)
        Try

            If (writeSessionValues) Then WriteSessionValue()
            Const PLUGINNAME As String = "GarlaRen.DRARALIODataCollector"

            '-> 1 Get all enabled entries
            Dim highlightInfos As ObservableCollection(Of DataHighlightInfo.DataHighlightInfo) = Infos(appSpace.Id)
            Dim data As DataTable = Nothing


            ' The category is built per space, for example TORRANOR_<space Guid>_DataHighLight, so
            ' the values of different spaces do not overwrite each other.
            Dim categoryName As String = "TORRANOR_" & appSpace.Id.ToString & "_DataHighLight"

            If (m_PublishedEntries Is Nothing) Then
                m_PublishedEntries = New Dictionary(Of ApplicationSpace, List(Of String))
            End If
            If Not m_PublishedEntries.ContainsKey(appSpace) Then
                m_PublishedEntries.Add(appSpace, New List(Of String))
            End If

            ' Publishing Nothing under each previously published key retracts its old value; the
            ' list is then cleared and refilled below with this run's keys.
            For Each rkv_id In m_PublishedEntries(appSpace)
                PlugInManager.Instance.PublishInformation(PLUGINNAME, categoryName, rkv_id, Nothing)
            Next
            m_PublishedEntries(appSpace).Clear()

            ' If there are no definitions, or none is enabled, only the retraction above happens
            ' and the coloring session settings are left unchanged.
            If (highlightInfos.Count > 0) Then
                For Each info As DataHighlightInfo.DataHighlightInfo In highlightInfos
                    If (info.IsEnabled) Then

                        ' Each enabled definition is queried separately, and later result tables
                        ' are merged into the first one returned.
                        Dim d = QueryElements(ds, info)
                        If data Is Nothing Then
                            data = d
                        Else
                            data.Merge(d)
                        End If
                    End If
                Next
                ' es gibt Einträge die aktiviert sind
                If (data IsNot Nothing) Then
                    ' Groups rows by RKV_ID so each element gets one published value; two rows
                    ' with ID X and names A and B give X -> "A, B".
                    Dim groupData = From row As DataRow In data.Rows
                                    Group row By rkv_id = row("RKV_ID").ToString Into g = Group

                    Dim d As Dictionary(Of String, PropertyValue) = New Dictionary(Of String, PropertyValue)

                    Dim converter As ISH.TypeConverters.ExpandableStringToArrayConverter = _
                        New ISH.TypeConverters.ExpandableStringToArrayConverter(", ")


                    For Each ge In groupData
                        d = New Dictionary(Of String, PropertyValue)
                        Dim names = New List(Of String)
                        For Each dr As DataRow In ge.g
                            names.Add(dr("NAME").ToString)
                        Next

                        ' The joined names become a string PropertyValue in the category, and the
                        ' converter handles the ", " separator; the PropertyValue's Name is used
                        ' as the dictionary key.
                        Dim p As New PropertyValue(categoryName, Join(names.ToArray(), ", "), "Name", appSpace.Name, appSpace.Name, "System.String", converter)
                        d.Add(p.Name, p)
                        ' Recording the key lets the next publish call retract it.
                        m_PublishedEntries(appSpace).Add(ge.rkv_id)
                        PlugInManager.Instance.PublishInformation(PLUGINNAME, categoryName, ge.rkv_id, d)

                    Next

                    ' Gathers the distinct first 14 characters of each RKV_ID, the same prefix
                    ' that QueryElements compares with the current floor IDs.
                    Dim floorHIDS As HashSet(Of String) = New HashSet(Of String)

                    For Each dr As DataRow In data.Rows
                        If Not floorHIDS.Contains(dr("RKV_ID").substring(0, 14)) Then
                            floorHIDS.Add(dr("RKV_ID").substring(0, 14))
                        End If
                    Next

                    ' Publishes with no key and no data to the two FLMan channels, then stores the
                    ' space and category as the coloring property and turns coloring on in the
                    ' session.
                    PlugInManager.Instance.PublishInformation("Eigenschaftenfärbung", "FLMan", Nothing, Nothing)
                    PlugInManager.Instance.PublishInformation("Beschriften", "FLMan", Nothing, Nothing)


                    SessionService.Set("PropertyColor_SetColorProperty", appSpace.Name & ";" & categoryName)
                    SessionService.Set("PropertyColor_SetColoringOnOff", "True")

                End If
            End If

        Catch ex As Exception
            LogHandler.ShowError(GetType(CommonModule), "Fehler " & vbNewLine & ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Builds two strings of "id|name;" items across all spaces, using the lower-cased Guid: one
    ''' for enabled definitions and one for all definitions. Both are stored under this type's full
    ''' name.
    ''' </summary>
    Private Shared Sub WriteSessionValue()
        Dim activeInfos As String = ""
        Dim alleInfos As String = ""
        For Each key In m_Infos.Keys
            For Each info As DataHighlightInfo.DataHighlightInfo In m_Infos(key)
                If (info.IsEnabled) Then
                    activeInfos = activeInfos & (info.Id.ToString().ToLower & "|" & info.Name & ";")
                End If
                alleInfos = alleInfos & (info.Id.ToString().ToLower & "|" & info.Name & ";")
            Next


        Next
        SessionService.Set(GetType(ElementHighlightDataProvider).FullName, "TORRANOR_DataHighlight_ActiveEntries", activeInfos)
        SessionService.Set(GetType(ElementHighlightDataProvider).FullName, "TORRANOR_DataHighlight_Entries", alleInfos)
    End Sub

    ''' <summary>
    ''' Runs the assignment query for one definition and returns rows with RKV_ID, HID and NAME
    ''' columns, or Nothing when no current floor IDs are available.
    ''' </summary>
    Private Shared Function QueryElements(ds As ISHDataSource, info As DataHighlightInfo.DataHighlightInfo) As DataTable
        Dim params As List(Of System.Data.Common.DbParameter) = New List(Of System.Data.Common.DbParameter)

        ' The HID and type lists are sent as comma-separated strings that the SQL splits with
        ' dbo.spSplitString; a missing list becomes an empty string.
        Dim pids = If(info.ElementHIDs Is Nothing, "", Join(info.ElementHIDs.ToArray, ","))
        Dim ptypes = If(info.ElementTypes Is Nothing, "", Join(info.ElementTypes.ToArray, ","))
        params.Add(ds.GetNewParameter("@assigntype", info.AssignType.ToString))
        ' TrimEnd removes trailing commas so the split yields no empty last item.
        params.Add(ds.GetNewParameter("@hids", pids.TrimEnd(New Char() {","c})))
        params.Add(ds.GetNewParameter("@types", ptypes.TrimEnd(New Char() {","c})))
        ' @depth is passed as the third argument of GetFullElementName, together with ' - ' as the
        ' separator, to build NAME.
        params.Add(ds.GetNewParameter("@depth", info.TextDepth))


        ' The floor ID text is inserted directly into an IN clause, so it must already be valid
        ' SQL list text; when it is empty, the query is skipped.
        Dim floorIDs As String = BLL.Common.ObjectKeyProvider.GetFloorIds_FromROOMs_SQLIn
        If floorIDs <> String.Empty Then

            Dim _sql As String


            _sql = "select assign.ID2 as RKV_ID" &
                ",pidx.HID" &
                ", ISH_torranor.GetFullElementName(pidx.hid,' - ',@depth) as NAME " &
                vbNewLine
            _sql = _sql &
                "from ish_torranor.PIDX_ASSIGNS assign" &
                vbNewLine
            _sql = _sql &
                "inner join ISH_torranor.PIDX pidx on pidx.HID = assign.id1" &
                vbNewLine
            _sql = _sql &
                "inner join ish_torranor.PIDX_ASSIGN_TYPES typ on typ.id = assign.xid" &
                vbNewLine
            _sql = _sql &
                "where typ.ID=@assigntype " &
                vbNewLine
            ' The ELEMENT type filters by the selected element HIDs; every other highlight type
            ' filters by element type UIDs instead.
            If info.HighlightType = "ELEMENT" Then
                _sql = _sql &
                    "and pidx.HID in (select pnr from dbo.spSplitString(@hids,','))" &
                    vbNewLine
            Else
                _sql = _sql &
                    "and pidx.TYPE_UID in (select pnr from dbo.spSplitString(@types,','))" &
                    vbNewLine
            End If

            ' Keeps only assignments whose first 14 characters of ID2 appear in the current floor
            ' list.
            _sql = _sql & " and left(assign.ID2,14) in (" & floorIDs & ")" &
                vbNewLine

            Dim data As DataTable
            data = ds.RunQuery(_sql, params.ToArray)

            'Nach der abfrage nach nach Bedingung filtern
            If info.TextFilter <> String.Empty Then
                For Each dr As DataRow In data.Rows
                    If Not dr("NAME").ToString.ToLower Like info.TextFilter.ToLower Then
                        ' Delete only marks an unchanged row as deleted, and the AcceptChanges
                        ' call below removes the marked rows. This is why deleting inside the For
                        ' Each over Rows does not disturb the loop.
                        dr.Delete()
                    End If
                Next

            End If

            data.AcceptChanges()
            QueryElements = data
        Else
            QueryElements = Nothing
        End If
    End Function

    ''' <summary>
    ''' Publish assigned elements to plugin
    ''' </summary>
    ''' <param name="appSpace">Application space for publishing elements</param>
    ''' <param name="textFilter">Filter of text</param>
    Private Shared Sub PublishHervorhebenAnlagendaten(ByVal ds As ISHDataSource, ByVal appSpace As ApplicationSpace, tEntries As List(Of PIDXEntry), ByVal assignType As Guid, ByVal assignName As String, ByVal highlightType As String, ByVal textDepth As Integer, ByVal textFilter As String)
        ' Runs the same retract, query, group and publish cycle as PublishInfos for an explicit
        ' entry list, and also zooms to a floor when all results lie on one floor that differs
        ' from the current floor.
        Try


            Const PLUGINNAME As String = "GarlaRen.DRARALIODataCollector"

            Dim categoryName As String = "TORRANOR_" & appSpace.Id.ToString & "_DataHighLight"

            If (m_PublishedEntries Is Nothing) Then
                m_PublishedEntries = New Dictionary(Of ApplicationSpace, List(Of String))
            End If
            If Not m_PublishedEntries.ContainsKey(appSpace) Then
                m_PublishedEntries.Add(appSpace, New List(Of String))
            End If

            For Each rkv_id In m_PublishedEntries(appSpace)
                PlugInManager.Instance.PublishInformation(PLUGINNAME, categoryName, rkv_id, Nothing)
            Next
            m_PublishedEntries(appSpace).Clear()


            Dim params As List(Of System.Data.Common.DbParameter) = New List(Of System.Data.Common.DbParameter)
            Dim pids As String = ""
            Dim ptypes As String = ""
            ' Both lists are built from the same entries; highlightType decides which one the
            ' query uses.
            For Each e As PIDXEntry In tEntries
                pids = pids & e.HID.ToString & ","
                ptypes = ptypes & e.TypeId.ToString & ","
            Next
            params.Add(ds.GetNewParameter("@assigntype", assignType.ToString))
            params.Add(ds.GetNewParameter("@hids", pids.TrimEnd(New Char() {","c})))
            params.Add(ds.GetNewParameter("@types", ptypes.TrimEnd(New Char() {","c})))
            params.Add(ds.GetNewParameter("@depth", textDepth))


            Dim _sql As String


            _sql = "select assign.ID2 as RKV_ID" & _
                ",pidx.HID" & _
                ", ISH_torranor.GetFullElementName(pidx.hid,' - ',@depth) as NAME " & _
                vbNewLine
            _sql = _sql & _
                "from ish_torranor.PIDX_ASSIGNS assign" & _
                vbNewLine
            _sql = _sql & _
                "inner join ISH_torranor.PIDX pidx on pidx.HID = assign.id1" & _
                vbNewLine
            _sql = _sql & _
                "inner join ish_torranor.PIDX_ASSIGN_TYPES typ on typ.id = assign.xid" & _
                vbNewLine
            _sql = _sql & _
                "where typ.ID=@assigntype " & _
                vbNewLine
            If highlightType = "ELEMENT" Then
                _sql = _sql & _
                    "and pidx.HID in (select pnr from dbo.spSplitString(@hids,','))" & _
                    vbNewLine
            Else
                _sql = _sql & _
                    "and pidx.TYPE_UID in (select pnr from dbo.spSplitString(@types,','))" & _
                    vbNewLine
            End If

            Dim dtRKV = ds.RunQuery(_sql, params.ToArray)


            Dim d As Dictionary(Of String, PropertyValue) = New Dictionary(Of String, PropertyValue)

            Dim converter As ISH.TypeConverters.ExpandableStringToArrayConverter = _
                New ISH.TypeConverters.ExpandableStringToArrayConverter(", ")

            ' An empty filter becomes "*", which Like matches against every name, so all rows
            ' pass.
            If textFilter = String.Empty Then textFilter = "*"


            ' The filter is applied in the query expression, and because groupData is evaluated
            ' lazily, it is re-evaluated by each For Each below.
            Dim groupData = From row As DataRow In dtRKV.Rows
                            Where row("NAME").ToString.ToLower Like textFilter.ToLower
                            Group row By rkv_id = row("RKV_ID").ToString Into g = Group


            For Each ge In groupData
                d = New Dictionary(Of String, PropertyValue)
                Dim names = New List(Of String)
                For Each dr As DataRow In ge.g
                    names.Add(dr("NAME").ToString)
                Next

                Dim p As New PropertyValue(categoryName, Join(names.ToArray(), ", "), "Name", appSpace.Name, appSpace.Name, "System.String", converter)
                d.Add(p.Name, p)
                m_PublishedEntries(appSpace).Add(ge.rkv_id)
                PlugInManager.Instance.PublishInformation(PLUGINNAME, categoryName, ge.rkv_id, d)

            Next

            ' Collects the distinct 14-character floor prefixes of the published IDs.
            Dim floorHIDS As List(Of String) = New List(Of String)

            For Each ge In groupData
                If Not floorHIDS.Contains(ge.rkv_id.Substring(0, 14)) Then
                    floorHIDS.Add(ge.rkv_id.Substring(0, 14))
                End If
            Next

            ' Zooms only when every grouped ID shares a single prefix that differs from the
            ' current floor list with its quotes removed; a current value of 'F1' becomes F1, so a
            ' sole prefix of F1 causes no zoom.
            If floorHIDS.Count = 1 Then
                If dtRKV.Rows.Count > 0 Then
                    Dim currentFloorIds As String = BLL.Common.ObjectKeyProvider.GetFloorIds_FromROOMs_SQLIn
                    Dim floorId As String = floorHIDS(0)
                    If currentFloorIds.Replace("'", "") <> floorId Then
                        Call BLL.FMCommon.ZoomToElement(floorId, PlugInManager.Instance, "TORRANOR")
                    End If
                End If
            End If

            ' Notifies the FLMan channels and switches coloring on for this category, as
            ' PublishInfos does.
            PlugInManager.Instance.PublishInformation("Eigenschaftenfärbung", "FLMan", Nothing, Nothing)
            PlugInManager.Instance.PublishInformation("Beschriften", "FLMan", Nothing, Nothing)

            SessionService.Set("PropertyColor_SetColorProperty", appSpace.Name & ";" & categoryName)
            SessionService.Set("PropertyColor_SetColoringOnOff", "True")

        Catch ex As Exception
            ' Any failure along the way is shown to the user through LogHandler, and the method
            ' returns normally.
            LogHandler.ShowError(GetType(CommonModule), "Fehler " & vbNewLine & ex.Message, ex)
        End Try

    End Sub

End Class

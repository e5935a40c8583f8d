' Reads, checks and writes region settings in the SETTINGS table, where each row has a key, a name
' and an optional app space. Every lookup runs in two steps. It first queries rows for the given
' app space, and only if that finds nothing does it query rows whose APPSPACE_UID is NULL, so
' app-space rows override shared ones. Region keys are "REGION_" followed by the region id.
' InsertUpdateRegionParameter calls ExistsRegionParameter to choose between UPDATE and INSERT.
Imports ISH.XMLStructure
Imports System.Data.Common

''' <summary>
''' Regions Data Class
''' </summary>
''' <remarks></remarks>
Public Class DataRegions
    Inherits Data

#Region "Select Methods"

    ''' <summary>
    ''' Wählt einen Regionsparameter aus.
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="regionId"></param>
    ''' <param name="name"></param>
    ''' <param name="appSpaceId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function SelectRegionParameter(ds As ISHDataSource, regionId As String, name As String, appSpaceId As Guid) As String

        'Variablen initalisieren
        Dim strSql As String = String.Empty
        ' The query matches a row by its exact key "REGION_" & regionId, or by using the row's KEY
        ' as a LIKE pattern against the raw region id. For regionId "12", both a row keyed
        ' "REGION_12" and a row keyed "1%" match. A Nothing regionId still gives the key "REGION_"
        ' and an empty @regionid.
        Dim dt As DataTable
        Dim value As String

        'SQL String zusammenbauen 
        strSql = "SELECT * FROM @schema.SETTINGS WHERE ([KEY] = @key OR @regionid like [KEY] ) AND NAME=@name AND APPSPACE_UID=@appspace"

        'Ausführen des Befehls
        dt = ds.RunQuery(PrepareSql(strSql), ds.GetNewParameter("@key", "REGION_" & regionId), ds.GetNewParameter("@regionid", If(regionId, String.Empty)),
                         ds.GetNewParameter("@name", If(name, String.Empty)), ds.GetNewParameter("@appspace", appSpaceId.ToString))

        ' When several rows match, only the first one returned is read, because the query sets no
        ' order.
        If dt.Rows.Count > 0 Then

            'Wert auslesen
            value = dt.Rows(0).Item("VALUE")
        Else
            'SQL String zusammenbauen 
            strSql = "SELECT * FROM @schema.SETTINGS WHERE ([KEY]=@key OR @regionid like [KEY] ) AND NAME=@name AND APPSPACE_UID IS NULL"

            'Ausführen des Befehls
            dt = ds.RunQuery(PrepareSql(strSql), ds.GetNewParameter("@key", "REGION_" & regionId), ds.GetNewParameter("@regionid", If(regionId, String.Empty)),
                             ds.GetNewParameter("@name", If(name, String.Empty)))
            ' This is the shared-row fallback, reached only when no app-space row matched.
            If dt.Rows.Count > 0 Then
                value = dt.Rows(0).Item("VALUE")
            Else
                ' A miss returns an empty string, so a missing setting and an empty stored value
                ' look the same to callers.
                value = String.Empty
            End If
        End If

        Return value
    End Function

    ''' <summary>
    ''' Wählt einen Regionsparameter aus.
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="regionId"></param>
    ''' <param name="name"></param>
    ''' <param name="appSpaceId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function SelectRegionParameters(ds As ISHDataSource, regionId As String, name As String, appSpaceId As Guid) As DataTable

        'Variablen initalisieren
        Dim strSql As String = String.Empty
        ' This runs the same two-step lookup but returns the whole table, so callers see every
        ' matching key.
        Dim dt As DataTable

        'SQL String zusammenbauen 
        strSql = "SELECT * FROM @schema.SETTINGS WHERE ([KEY] = @key OR @regionid like [KEY] ) AND NAME=@name AND APPSPACE_UID=@appspace"

        'Ausführen des Befehls
        dt = ds.RunQuery(PrepareSql(strSql), ds.GetNewParameter("@key", "REGION_" & regionId), ds.GetNewParameter("@regionid", If(regionId, String.Empty)),
                         ds.GetNewParameter("@name", If(name, String.Empty)), ds.GetNewParameter("@appspace", appSpaceId.ToString))

        If dt.Rows.Count > 0 Then

            'Wert auslesen
            Return dt
        Else
            'SQL String zusammenbauen 
            strSql = "SELECT * FROM @schema.SETTINGS WHERE ([KEY]=@key OR @regionid like [KEY] ) AND NAME=@name AND APPSPACE_UID IS NULL"

            'Ausführen des Befehls
            dt = ds.RunQuery(PrepareSql(strSql), ds.GetNewParameter("@key", "REGION_" & regionId), ds.GetNewParameter("@regionid", If(regionId, String.Empty)),
                             ds.GetNewParameter("@name", If(name, String.Empty)))
            If dt.Rows.Count > 0 Then
                Return dt
            Else
                ' Unlike SelectRegionParameter, a miss here returns Nothing instead of an empty
                ' table, so callers must check for Nothing before reading Rows.
                Return Nothing
            End If
        End If

    End Function

    ''' <summary>
    ''' This overload matches by name, app space and TYPE_UID with no key condition. It keeps the
    ''' same order: app-space rows first, then rows with a NULL app space, then an empty string.
    ''' </summary>
    Public Shared Function SelectRegionParameter(ds As ISHDataSource, regionId As String, name As String, appSpaceId As Guid, typId As String) As String

        'Variablen initalisieren
        Dim strSql As String = String.Empty
        Dim dt As DataTable
        Dim value As String

        'SQL String zusammenbauen 
        strSql = "SELECT * FROM @schema.SETTINGS WHERE NAME=@name AND APPSPACE_UID=@appspace AND TYPE_UID=@typeid"

        'Ausführen des Befehls
        dt = ds.RunQuery(PrepareSql(strSql), ds.GetNewParameter("@name", If(name, String.Empty)), ds.GetNewParameter("@appspace", appSpaceId.ToString),
                         ds.GetNewParameter("@typeid", If(typId, String.Empty)))

        If dt.Rows.Count > 0 Then

            'Wert auslesen
            value = dt.Rows(0).Item("VALUE")
        Else
            'SQL String zusammenbauen 
            strSql = "SELECT * FROM @schema.SETTINGS WHERE NAME=@name AND APPSPACE_UID IS NULL AND TYPE_UID=@typeid"

            'Ausführen des Befehls
            dt = ds.RunQuery(PrepareSql(strSql), ds.GetNewParameter("@name", If(name, String.Empty)), ds.GetNewParameter("@typeid", If(typId, String.Empty)))
            If dt.Rows.Count > 0 Then
                value = dt.Rows(0).Item("VALUE")
            Else
                value = String.Empty
            End If
        End If

        Return value
    End Function

#End Region

    ''' <summary>
    ''' ExistsRegionParameter counts both app-space and shared rows, so the UPDATE branch runs when
    ''' either exists. The INSERT branch always creates an app-space row.
    ''' </summary>
    Public Shared Sub InsertUpdateRegionParameter(ds As ISHDataSource, regionId As String, name As String, appSpaceId As Guid, value As String)

        'SQL String zusammenbauen 
        Dim strSql As String = ""

        Dim list As New List(Of DbParameter)
        If ExistsRegionParameter(ds, regionId, name, appSpaceId) Then

            ' The WHERE clause updates the app-space row when one exists; otherwise the NOT EXISTS
            ' test selects the shared NULL-app-space row. For example, if only a shared row
            ' exists, that shared row is overwritten and no app-space row is added.
            strSql = "UPDATE @schema.SETTINGS SET VALUE=@value WHERE [KEY]=@key AND NAME=@name AND (APPSPACE_UID=@appspace OR " &
                        "(APPSPACE_UID IS NULL AND NOT EXISTS (SELECT 1 FROM @schema.SETTINGS WHERE [KEY]=@key AND NAME=@name AND APPSPACE_UID=@appspace)))"

            list.Add(ds.GetNewParameter("@key", "REGION_" & regionId))
            list.Add(ds.GetNewParameter("@name", name))
            list.Add(ds.GetNewParameter("@appspace", appSpaceId.ToString))
            list.Add(ds.GetNewParameter("@value", value))
        Else
            strSql = "INSERT INTO @schema.SETTINGS ([KEY],NAME,APPSPACE_UID,[VALUE]) " &
                        "VALUES (@key,@name,@appspace,@value)"
            list.Add(ds.GetNewParameter("@key", "REGION_" & regionId))
            list.Add(ds.GetNewParameter("@name", name))
            list.Add(ds.GetNewParameter("@appspace", appSpaceId))
            list.Add(ds.GetNewParameter("@value", value))

        End If
        'Ausführen des Befehls
        ds.ExcecuteNonQuery(PrepareSql(strSql), list.ToArray)
    End Sub

    ''' <summary>
    ''' This uses only the exact key and never treats KEY as a LIKE pattern. A setting that the
    ''' selects find only through a pattern key therefore counts as absent, and
    ''' InsertUpdateRegionParameter inserts a new row for it.
    ''' </summary>
    Public Shared Function ExistsRegionParameter(ds As ISHDataSource, regionId As String, name As String, appSpaceId As Guid) As Boolean
        'Variablen initalisieren
        Dim strSql As String = String.Empty
        Dim anz As Integer

        'SQL String zusammenbauen 
        strSql = "SELECT count(*) as anz FROM @schema.SETTINGS WHERE [KEY]=@key AND NAME=@name AND APPSPACE_UID=@appspace"

        'Ausführen des Befehls
        anz = CInt(ds.RunQuery(PrepareSql(strSql), ds.GetNewParameter("@key", "REGION_" & regionId), ds.GetNewParameter("@name", If(name, String.Empty)),
                               ds.GetNewParameter("@appspace", appSpaceId.ToString)).Rows(0).Item("anz"))
        If anz > 0 Then
            Return True
        Else
            'SQL String zusammenbauen 
            strSql = "SELECT count(*) as anz FROM @schema.SETTINGS WHERE [KEY]=@key AND NAME=@name AND APPSPACE_UID IS NULL"
            ' count(*) always returns one row, so Rows(0) exists even when nothing matches.
            anz = CInt(ds.RunQuery(PrepareSql(strSql), ds.GetNewParameter("@key", "REGION_" & regionId), ds.GetNewParameter("@name", If(name, String.Empty))).Rows(0).Item("anz"))
            Return anz > 0
        End If

    End Function
End Class

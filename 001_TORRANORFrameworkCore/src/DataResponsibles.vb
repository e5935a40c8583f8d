' Reads and maintains responsible-person assignments stored against element HIDs. An assignment on
' one HID also covers every element whose HID begins with it. PNR values may hold several person
' numbers separated by semicolons. SelectResponsibles feeds ResponsiblesFilterList, which prunes a
' caller's table down to the elements the given or current persons are responsible for. Every
' statement passes through Data.PrepareSql before it runs on the supplied data source.
Imports ISH.XMLStructure
Imports System.Data.Common

Public Class DataResponsibles
    Inherits Data

    Public Shared Function SelectResponsibles(ByVal ds As ISHDataSource) As DataTable

        ' The inner join drops responsible rows whose HID has no PIDX entry, and it adds the
        ' element's name as ElementName.
        Dim sql As String = "SELECT RES.*, PIDX.NAME AS ElementName FROM @schema.OT_MT_RESPONSIBLES AS RES" & vbCrLf
        sql &= "INNER JOIN @schema.PIDX AS PIDX ON RES.HID=PIDX.HID" & vbCrLf
        sql &= "ORDER BY RES.HID" & vbCrLf

        Return ds.RunQuery(Data.PrepareSql(sql))

    End Function

    Public Shared Sub InsertResponsibleElement(ByVal ds As ISHDataSource, ByVal HID As String)

        ' Creates a placeholder row with person type 10, an empty PNR and GewerkId 0, to be filled
        ' in later by UpdateResponsibles.
        Dim sql As String = "INSERT INTO @schema.OT_MT_RESPONSIBLES (HID,PersonType,PNR,GewerkId) VALUES (@hid,10,'',0)"

        ds.ExcecuteNonQuery(Data.PrepareSql(sql), New DbParameter() {ds.GetNewParameter("@hid", HID)})

    End Sub

    Public Shared Sub InsertResponsibleElement(ByVal ds As ISHDataSource, ByVal HID As String, ByVal pnrs As String, ByVal personType As Integer)

        ' GewerkId is not listed, so the new row gets whatever the column defaults to.
        Dim sql As String = "INSERT INTO @schema.OT_MT_RESPONSIBLES (HID,PersonType,PNR) VALUES (@hid,@ptyp,@pnr)"

        ds.ExcecuteNonQuery(Data.PrepareSql(sql), New DbParameter() {ds.GetNewParameter("@hid", HID), ds.GetNewParameter("@ptyp", personType), ds.GetNewParameter("@pnr", pnrs)})

    End Sub

    Public Shared Sub UpdateResponsibles(ByVal ds As ISHDataSource, ByVal Id As Integer, ByVal PNR As String, ByVal PersType As Integer, ByVal GewerkId As Integer)

        Dim sql As String = "update @schema.OT_MT_RESPONSIBLES SET PersonType=@ptype,PNR=@pnr,GewerkId=@gid WHERE ID=@id"

        ds.ExcecuteNonQuery(Data.PrepareSql(sql), New DbParameter() {ds.GetNewParameter("@ptype", PersType), ds.GetNewParameter("@pnr", PNR), ds.GetNewParameter("@id", Id), ds.GetNewParameter("@gid", GewerkId)})

    End Sub

    Public Shared Sub DeleteResponsibles(ByVal ds As ISHDataSource, ByVal Id As Integer)

        Dim sql As String = "delete from @schema.OT_MT_RESPONSIBLES WHERE ID=@id"

        ds.ExcecuteNonQuery(Data.PrepareSql(sql), New DbParameter() {ds.GetNewParameter("@id", Id)})

    End Sub

    ''' <summary>
    ''' Deletes from table every row whose HID column, named by hidPropertyName, is not covered by
    ''' an assignment to one of the given PNRs. The table is changed in place and its pending
    ''' changes are accepted.
    ''' </summary>
    Public Shared Sub ResponsiblesFilterList(ByVal ds As ISHDataSource, ByVal hidPropertyName As String, ByVal pnrs As String, ByVal table As DataTable)

        Dim responsibles As DataTable = SelectResponsibles(ds)
        Dim pnrsByHid As New Dictionary(Of String, String)
        Dim pnrList As String()

        ' Builds a map from HID to a joined PNR list. For example, rows A/"1" and A/"2" give A →
        ' "1;2". Rows with an empty PNR are skipped.
        For Each row As DataRow In responsibles.Rows
            If row("PNR").ToString <> String.Empty Then
                If pnrsByHid.ContainsKey(CStr(row("HID"))) Then
                    pnrsByHid(CStr(row("HID"))) = pnrsByHid(CStr(row("HID"))) + ";" & row("PNR")
                Else
                    pnrsByHid.Add(CStr(row("HID")), CStr(row("PNR")))
                End If
            End If
        Next

        ' An empty pnrs falls back to the current user's PNR. With no current user the list
        ' becomes a single empty entry, which matches only an empty segment in a stored value.
        If pnrs = String.Empty AndAlso ISH.PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser IsNot Nothing Then
            pnrs = ISH.PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.PNR
        End If

        pnrList = pnrs.Split(";"c)

        ' Accepting first turns Added rows into Unchanged ones, so Delete below only marks them.
        ' Deleting an Added row would remove it from Rows during the For Each.
        table.AcceptChanges()

        For Each row As DataRow In table.Rows
            Dim found As Boolean = False
            For Each hid As String In pnrsByHid.Keys
                ' Matching is by prefix, so an assignment on HID "A.B" covers a row with HID
                ' "A.B.C".
                If row(hidPropertyName).ToString.StartsWith(hid) Then
                    For Each pnr As String In pnrList
                        ' Wrapping both sides in semicolons keeps PNR "12" from matching inside
                        ' "123;5". The check becomes ";123;5;" contains ";12;", which is false.
                        If (";" + pnrsByHid(hid) + ";").Contains(";" + pnr + ";") Then
                            found = True
                            Exit For
                        End If
                    Next
                End If
                If found Then Exit For
            Next
            If Not found Then
                row.Delete()
            End If
        Next

        ' Commits the deletions, physically removing the marked rows.
        table.AcceptChanges()

    End Sub

    Public Shared Function SelectElementResponsibles(ByVal ds As ISHDataSource, ByVal HID As String) As String

        ' LEFT(@hid, LEN(HID)) selects assignments on the element and on all its ancestors. For
        ' @hid "A.B.C", a row with HID "A.B" compares against LEFT("A.B.C",3) = "A.B" and matches.
        Dim sql As String = "SELECT PNR FROM @schema.OT_MT_RESPONSIBLES WHERE HID=LEFT(@hid,LEN(HID))"

        Dim dt As DataTable = ds.RunQuery(Data.PrepareSql(sql), New DbParameter() {ds.GetNewParameter("@hid", HID)})

        Dim result As String = ""

        If dt.Rows.Count > 0 Then
            For Each row As Object In dt.Rows
                ' Empty or multi-valued PNRs produce doubled separators. For example, "1", "" and
                ' "2;" give "1;;2;;". The loop below collapses this to "1;2;" and the trim then
                ' gives "1;2".
                result &= row("PNR") & ";"
            Next
            Do While result.Contains(";;")
                result = result.Replace(";;", ";")
            Loop
            result = result.Trim(New Char() {";"c, " "c})
        End If

        Return result

    End Function

    ''' <summary>
    ''' Defaults to including assignments inherited from ancestor HIDs.
    ''' </summary>
    Public Shared Function SelectElementResponsiblesTable(ByVal ds As ISHDataSource, ByVal hid As String, ByVal personType As Integer) As DataTable

        Return SelectElementResponsiblesTable(ds, hid, personType, False)

    End Function

    Public Shared Function SelectElementResponsiblesTable(ByVal ds As ISHDataSource, ByVal hid As String, ByVal personType As Integer, ByVal IgnoreParents As Boolean) As DataTable

        Dim sql As String = "SELECT * FROM @schema.OT_MT_RESPONSIBLES as res" & vbCrLf

        ' IgnoreParents restricts the result to exact HID matches. Otherwise the same prefix rule
        ' as SelectElementResponsibles applies.
        If IgnoreParents Then
            sql &= "WHERE res.HID=@hid"
        Else
            sql &= "WHERE res.HID=LEFT(@hid,LEN(res.HID))"
        End If

        ' The leading space is required because the WHERE fragments above end without whitespace.
        sql &= " and PersonType=@ptyp"

        Return ds.RunQuery(Data.PrepareSql(sql), New DbParameter() {ds.GetNewParameter("@hid", hid), ds.GetNewParameter("@ptyp", personType)})

    End Function

    ''' <summary>
    ''' Returns assignments of every person type for the element and its ancestors.
    ''' </summary>
    Public Shared Function SelectElementResponsiblesTable(ByVal ds As ISHDataSource, ByVal hid As String) As DataTable

        Dim sql As String = "SELECT * FROM @schema.OT_MT_RESPONSIBLES as res" & vbCrLf
        sql &= "WHERE res.HID=LEFT(@hid,LEN(res.HID))"

        Return ds.RunQuery(Data.PrepareSql(sql), New DbParameter() {ds.GetNewParameter("@hid", hid)})

    End Function

    Public Shared Function SelectResponsibleSurrogate(ByVal ds As ISHDataSource, ByVal pnr As String, ByVal personType As Integer, ByVal appSpaceId As Integer) As DataTable

        Dim sql As String = "SELECT * FROM @schema.OT_MT_RESPONSIBLES_STV as res" & vbCrLf
        ' Filters by the responsible's PNR, a fixed RES_DVNR of '1' and the integer app space id.
        sql &= "WHERE res.RES_PNR=@pnr and res.RES_DVNR='1' and APPSPACE_ID=@appid" & vbCrLf

        Return ds.RunQuery(Data.PrepareSql(sql), New DbParameter() {ds.GetNewParameter("@pnr", pnr), ds.GetNewParameter("@appid", appSpaceId)})

    End Function

    Public Shared Function SelectResponsiblesTypes(ByVal ds As ISHDataSource) As DataTable

        Return ds.RunQuery(Data.PrepareSql("SELECT * FROM @schema.OT_MT_RESPONSIBLES_TYPES"))

    End Function

    ''' <summary>
    ''' Keyed by TypeId; when TypeId repeats, the first row read is kept.
    ''' </summary>
    Public Shared Function SelectResponsiblesTypesDict(ByVal ds As ISHDataSource) As Dictionary(Of Integer, DataRow)

        Dim types As DataTable = SelectResponsiblesTypes(ds)
        Dim result As New Dictionary(Of Integer, DataRow)

        For Each row As DataRow In types.Rows
            If Not result.ContainsKey(CInt(row("TypeId"))) Then
                result.Add(CInt(row("TypeId")), row)
            End If
        Next

        Return result

    End Function

    Public Shared Function SelectGewerke(ByVal ds As ISHDataSource) As DataTable

        ' Uses the fixed lookup category WI_QUAL_MAINTAIN and returns id/text pairs sorted by
        ' text.
        Return ds.RunQuery(Data.PrepareSql("select LOOKUPID, VALUE from @schema.LOOKUP_VALUES where LOOKUP_BERID = 'WI_QUAL_MAINTAIN' order by VALUE"))

    End Function

End Class
